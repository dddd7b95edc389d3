<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Reports.ServiceEnd" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Service End</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <p>
        Service ends within <asp:TextBox ID="txtDays" runat="server" Columns="4" /> days
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtDays" Display="Dynamic" ErrorMessage="Enter a number of days" />
        <asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="txtDays" Operator="DataTypeCheck" Type="Integer" Display="Dynamic" ErrorMessage="Not a number" />
        <asp:Button ID="butSubmit" runat="server" Text="Run" />
    </p>
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" AutoGenerateColumns="false" EmptyDataText="No customers.">
        <Columns>
            <asp:BoundField DataField="FName" HeaderText="First Name" />
            <asp:BoundField DataField="LName" HeaderText="Last Name" />
            <asp:BoundField DataField="Phone" HeaderText="Phone" />
            <asp:BoundField DataField="Email" HeaderText="Email" />
            <asp:BoundField DataField="EndDate" HeaderText="End Date" />
        </Columns>
    </asp:GridView>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT C.FName, C.LName, C.Phone, C.Email, C.EndDate FROM Customers AS C WITH (NOLOCK) WHERE C.CompanyID = @CompanyID AND C.Disable = 0 AND C.Deleted = 0 AND C.EndDate &gt; @CurrentDate AND C.EndDate &lt; dateadd(d, @Days, @CurrentDate) ORDER BY C.LName, C.FName">
        <SelectParameters>
            <asp:ControlParameter Name="Days" ControlID="txtDays" Type="Int32" />
        </SelectParameters>
    </asp:SqlDataSource>
</asp:Content>
