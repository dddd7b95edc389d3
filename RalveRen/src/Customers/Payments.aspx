<%@ Page Language="C#" AutoEventWireup="true" Inherits="RalveRen.Customers.Payments" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Payments</title></head>
<body>
    <form id="form1" runat="server">
        <asp:HyperLink ID="lnkHelp" runat="server" Visible="false" />
        <asp:GridView ID="grdPayments" runat="server" DataSourceID="SqlDataSource1" AutoGenerateColumns="false" EmptyDataText="No payments.">
            <Columns>
                <asp:BoundField DataField="PayDate" HeaderText="Date" />
                <asp:BoundField DataField="ServiceName" HeaderText="Service" />
                <asp:BoundField DataField="Signup" HeaderText="Signup" />
                <asp:BoundField DataField="Monthly" HeaderText="Monthly" />
                <asp:BoundField DataField="Usage" HeaderText="Usage" />
                <asp:BoundField DataField="Total" HeaderText="Total" />
                <asp:BoundField DataField="OperatorID" HeaderText="Operator" />
            </Columns>
        </asp:GridView>
        <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
            SelectCommand="SELECT P.PayDate, ServiceName = S.Name, P.Signup, P.Monthly, P.Usage, P.Total, P.OperatorID FROM Payments P LEFT JOIN Services S ON S.ID = P.ServiceID WHERE P.CustomerID = @CustomerID ORDER BY P.PayDate DESC">
            <SelectParameters>
                <asp:QueryStringParameter Name="CustomerID" QueryStringField="CustomerID" Type="Int32" />
            </SelectParameters>
        </asp:SqlDataSource>
        <p><a href="#" onclick="window.close(); return false;">Close</a></p>
    </form>
</body>
</html>
