<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Customers.Default" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Customers</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <p><asp:HyperLink ID="lnkAdd" runat="server" NavigateUrl="edit.aspx" Text="Add Customer" /></p>
    <p>First Name: <asp:TextBox ID="txtFirstName" runat="server" />
        Last Name: <asp:TextBox ID="txtLastName" runat="server" />
        Login ID: <asp:TextBox ID="txtLogin" runat="server" />
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
        <asp:Button ID="btnClearFilters" runat="server" Text="Clear Filters" OnClick="btnClearFilters_Click" /></p>
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" AutoGenerateColumns="false" DataKeyNames="ID"
        AllowPaging="true" PageSize="50" EmptyDataText="No customers found.">
        <Columns>
            <asp:HyperLinkField Text="Edit" DataNavigateUrlFields="ID" DataNavigateUrlFormatString="edit.aspx?ID={0}" />
            <asp:BoundField DataField="FName" HeaderText="First Name" />
            <asp:BoundField DataField="LName" HeaderText="Last Name" />
            <asp:BoundField DataField="ServiceName" HeaderText="Service" />
            <asp:BoundField DataField="EndDate" HeaderText="End Date" DataFormatString="{0:d}" />
            <asp:BoundField DataField="Balance" HeaderText="Balance" />
            <asp:CheckBoxField DataField="Disable" HeaderText="Disabled" />
        </Columns>
    </asp:GridView>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT ID, FName, LName, EndDate, Balance, Disable, ServiceName = (SELECT Name FROM Services WHERE Services.ID = Customers.ServiceID) FROM Customers WHERE CompanyID = @CompanyID AND Deleted = 0 AND FName LIKE @FName + '%' AND LName LIKE @LName + '%' AND (@Login = '' OR ID IN (SELECT CustomerID FROM Logins WHERE LoginID LIKE @Login + '%')) ORDER BY LName, FName">
        <SelectParameters>
            <asp:ControlParameter Name="FName" ControlID="txtFirstName" PropertyName="Text" ConvertEmptyStringToNull="false" />
            <asp:ControlParameter Name="LName" ControlID="txtLastName" PropertyName="Text" ConvertEmptyStringToNull="false" />
            <asp:ControlParameter Name="Login" ControlID="txtLogin" PropertyName="Text" ConvertEmptyStringToNull="false" />
        </SelectParameters>
    </asp:SqlDataSource>
</asp:Content>
