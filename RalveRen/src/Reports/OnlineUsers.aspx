<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Reports.OnlineUsers" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Online Users</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <p>
        <asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh" />
        <asp:CheckBox ID="chkAutorefresh" runat="server" Text="Auto refresh every" AutoPostBack="true" />
        <asp:TextBox ID="txtSeconds" runat="server" Text="30" Columns="4" />
        <asp:Label ID="Label1" runat="server" Text="seconds" />
        <asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="txtSeconds" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Not a number" />
    </p>
    <p>
        <asp:Label ID="Label2" runat="server" Text="Login ID:" />
        <asp:TextBox ID="txtLoginID" runat="server" />
        <asp:Button ID="btnRemove" runat="server" Text="Remove" OnClick="btnRemove_Click" CausesValidation="false" />
    </p>
    <p>Connected: <asp:Label ID="lblNumLogins" runat="server" /></p>
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" AutoGenerateColumns="false" EnableViewState="false" EmptyDataText="No user is connected.">
        <Columns>
            <asp:BoundField DataField="LoginID" HeaderText="Login ID" />
            <asp:BoundField DataField="FName" HeaderText="First Name" />
            <asp:BoundField DataField="LName" HeaderText="Last Name" />
            <asp:BoundField DataField="IP" HeaderText="IP" />
            <asp:BoundField DataField="NasIP" HeaderText="NAS IP" />
            <asp:BoundField DataField="NasPort" HeaderText="NAS Port" />
            <asp:BoundField DataField="StartTime" HeaderText="Start Time" />
            <asp:BoundField DataField="LastUpdate" HeaderText="Last Update" />
            <asp:BoundField DataField="TotalTime" HeaderText="Total Time" />
            <asp:BoundField DataField="InOctets" HeaderText="In Octets" />
            <asp:BoundField DataField="OutOctets" HeaderText="Out Octets" />
        </Columns>
    </asp:GridView>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT Co.LoginID, Cu.FName, Cu.LName, Co.IP, Co.NasIP, Co.NasPort, Co.StartTime, Co.LastUpdate, Co.TotalTime, Co.InOctets, Co.OutOctets FROM Connected AS Co WITH (NOLOCK) JOIN Customers AS Cu WITH (NOLOCK) ON Cu.ID = Co.CustomerID WHERE Cu.CompanyID = @CompanyID ORDER BY Co.LoginID">
        <SelectParameters>
            <asp:SessionParameter Name="CompanyID" SessionField="OperatorCompany" Type="Int32" />
        </SelectParameters>
    </asp:SqlDataSource>
</asp:Content>
