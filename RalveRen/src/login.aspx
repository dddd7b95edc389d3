<%@ Page Language="C#" AutoEventWireup="true" Inherits="RalveRen.login" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Login</title></head>
<body>
    <form id="form1" runat="server">
        <h2>RADIUS Administration</h2>
        <table>
            <tr><td>User ID:</td><td><asp:TextBox ID="txtUserID" runat="server" />
                <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtUserID" ErrorMessage="Required" /></td></tr>
            <tr><td>Password:</td><td><asp:TextBox ID="txtPassword" runat="server" TextMode="Password" />
                <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="txtPassword" ErrorMessage="Required" /></td></tr>
            <tr><td></td><td><asp:CheckBox ID="chkRemember" runat="server" Text="Remember me" /></td></tr>
            <tr><td></td><td><asp:Button ID="butLogin" runat="server" Text="Login" OnClick="butLogin_Click" /></td></tr>
        </table>
        <asp:Label ID="lblMessage" runat="server" ForeColor="Red" />
    </form>
</body>
</html>
