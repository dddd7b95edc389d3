<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Customers.AutoDel" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Auto Delete Customers</asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <p><asp:Label ID="lblMessage" runat="server" ForeColor="Red" Visible="false" EnableViewState="false" /></p>
    <table>
        <tr><td>First Name:</td><td>
            <asp:RadioButtonList ID="optFirst" runat="server" RepeatDirection="Horizontal">
                <asp:ListItem Text="Starts with" Selected="True" />
                <asp:ListItem Text="Ends with" />
                <asp:ListItem Text="Contains" />
            </asp:RadioButtonList></td><td><asp:TextBox ID="txtFirstName" runat="server" /></td></tr>
        <tr><td>Last Name:</td><td>
            <asp:RadioButtonList ID="optLast" runat="server" RepeatDirection="Horizontal">
                <asp:ListItem Text="Starts with" Selected="True" />
                <asp:ListItem Text="Ends with" />
                <asp:ListItem Text="Contains" />
            </asp:RadioButtonList></td><td><asp:TextBox ID="txtLastName" runat="server" /></td></tr>
    </table>
    <asp:Button ID="btnSubmit" runat="server" Text="Delete" OnClick="btnSubmit_Click" OnClientClick="return confirm('Do you really want to delete the matched customers?');" />
</asp:Content>
