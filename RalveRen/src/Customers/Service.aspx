<%@ Page Language="C#" AutoEventWireup="true" Inherits="RalveRen.Customers.Service" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Service and Payment</title>
    <script src="../js/popup.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:HyperLink ID="lnkHelp" runat="server" Visible="false" />
        <asp:SqlDataSource ID="SQLCurrentService" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
            SelectCommand="SELECT S.Name, C.EndDate, C.Balance, Duration = ISNULL(S.Duration, 0), C.ServiceID FROM Customers C LEFT JOIN Services S ON S.ID = C.ServiceID WHERE C.ID = @CustomerID">
            <SelectParameters>
                <asp:QueryStringParameter Name="CustomerID" QueryStringField="CustomerID" Type="Int32" />
            </SelectParameters>
        </asp:SqlDataSource>
        <table>
            <tr><td>Current Service:</td><td><asp:Label ID="lblCurrService" runat="server" /></td></tr>
            <tr><td>End Date:</td><td><asp:Label ID="lblEndDate" runat="server" /><asp:HiddenField ID="hidOldDuration" runat="server" /></td></tr>
            <tr><td>Balance:</td><td><asp:Label ID="lblBalance" runat="server" /></td></tr>
            <tr><td>New Service:</td><td>
                <asp:DropDownList ID="drpServices" runat="server" DataSourceID="SQLServices" DataTextField="Name" DataValueField="ID"
                    AppendDataBoundItems="true" AutoPostBack="true" OnDataBound="drpServices_DataBound" OnSelectedIndexChanged="drpServices_SelectedIndexChanged">
                    <asp:ListItem Value="0" Text="" />
                </asp:DropDownList>
                <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="drpServices" InitialValue="0" ErrorMessage="Required" />
                <asp:SqlDataSource ID="SQLServices" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
                    SelectCommand="SELECT ID, Name, SignupFee, MonthlyFee, Duration FROM Services WHERE CompanyID = @CompanyID ORDER BY Name" /></td></tr>
            <tr><td>Signup Fee:</td><td><asp:Label ID="lblSignup" runat="server" /><asp:HiddenField ID="hidNewDuration" runat="server" /></td></tr>
            <tr><td>Monthly Fee:</td><td><asp:Label ID="lblMonthly" runat="server" /></td></tr>
            <tr><td>Usage Credit:</td><td><asp:TextBox ID="txtUsage" runat="server" />
                <asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="txtUsage" Type="Currency" Operator="DataTypeCheck" ErrorMessage="Must be an amount" /></td></tr>
            <tr><td>Total:</td><td><asp:Label ID="lblTotal" runat="server" />
                <asp:Button ID="butRefresh" runat="server" Text="Refresh" OnClick="butRefresh_Click" /></td></tr>
            <tr><td>Payment:</td><td>
                <asp:DropDownList ID="drpPayment" runat="server">
                    <asp:ListItem Value="0" Text="Cash" />
                    <asp:ListItem Value="1" Text="Check" />
                    <asp:ListItem Value="2" Text="Credit Card" />
                </asp:DropDownList></td></tr>
        </table>
        <p><asp:Button ID="butOK" runat="server" Text="OK" OnClick="butOK_Click" />
            <asp:Button ID="butCancel" runat="server" Text="Cancel" OnClick="butCancel_Click" CausesValidation="false" /></p>
    </form>
</body>
</html>
