<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Reports.LowBalance" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Low Balance</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <p>
        Balance under <asp:TextBox ID="txtBalance" runat="server" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtBalance" Display="Dynamic" ErrorMessage="Enter an amount" />
        <asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="txtBalance" Operator="DataTypeCheck" Type="Currency" Display="Dynamic" ErrorMessage="Not a number" />
        <asp:Button ID="butSubmit" runat="server" Text="Run" />
    </p>
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" AutoGenerateColumns="false" EmptyDataText="No customers.">
        <Columns>
            <asp:BoundField DataField="FName" HeaderText="First Name" />
            <asp:BoundField DataField="LName" HeaderText="Last Name" />
            <asp:BoundField DataField="Phone" HeaderText="Phone" />
            <asp:BoundField DataField="Email" HeaderText="Email" />
            <asp:BoundField DataField="Balance" HeaderText="Balance" DataFormatString="{0:N2}" />
        </Columns>
    </asp:GridView>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT C.FName, C.LName, C.Phone, C.Email, C.Balance FROM Customers AS C WITH (NOLOCK) JOIN Services AS S WITH (NOLOCK) ON S.ID = C.ServiceID WHERE C.CompanyID = @CompanyID AND C.Disable = 0 AND C.Deleted = 0 AND S.BillingModel = 1 AND C.EndDate &gt; @CurrentDate AND C.Balance &lt; @Balance ORDER BY C.LName, C.FName">
        <SelectParameters>
            <asp:ControlParameter Name="Balance" ControlID="txtBalance" Type="Decimal" />
        </SelectParameters>
    </asp:SqlDataSource>
</asp:Content>
