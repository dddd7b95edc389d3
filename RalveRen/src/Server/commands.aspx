<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Server.Commands" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Server Commands</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <asp:Panel ID="pnlDefault" runat="server">
        <p>RADIUS server computer: <asp:TextBox ID="txtServerName" runat="server" Text="." />
            <asp:Button ID="butChangeServer" runat="server" Text="Connect" OnClick="butChangeServer_Click" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtServerName" ErrorMessage="Required" /></p>
        <p>Status: <asp:Label ID="lblStatus" runat="server" />
            <asp:Button ID="butRefresh" runat="server" Text="Refresh" OnClick="butRefresh_Click" CausesValidation="false" /></p>
        <p><asp:Button ID="butStart" runat="server" Text="Start" OnClick="butStart_Click" CausesValidation="false" />
            <asp:Button ID="butStop" runat="server" Text="Stop" OnClick="butStop_Click" CausesValidation="false" /></p>
        <p><asp:Button ID="ButReloadConfig" runat="server" Text="Reload settings" OnClick="ButReloadConfig_Click" CausesValidation="false" />
            <asp:Button ID="butReloadClients" runat="server" Text="Reload clients" OnClick="butReloadClients_Click" CausesValidation="false" />
            <asp:Button ID="butReloadDictionary" runat="server" Text="Reload dictionary" OnClick="butReloadDictionary_Click" CausesValidation="false" />
            <asp:Button ID="butReloadProxy" runat="server" Text="Reload proxy" OnClick="butReloadProxy_Click" CausesValidation="false" />
            <asp:Button ID="butNotifications" runat="server" Text="Refresh notifications" OnClick="butNotifications_Click" CausesValidation="false" />
            <asp:Button ID="butClearLog" runat="server" Text="Clear log" OnClick="butClearLog_Click" CausesValidation="false" />
            <asp:Button ID="butViewLog" runat="server" Text="View log" OnClick="butViewLog_Click" CausesValidation="false" /></p>
        <asp:Label ID="lblError" runat="server" ForeColor="Red" Visible="false" />
    </asp:Panel>
</asp:Content>
