<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Reports.CompanyUsage" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Company Usage</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <p>
        From <asp:TextBox ID="txtStartDate" runat="server" />
        <img id="Img1" runat="server" alt="Calendar" onclick="window.open('../Utility/calendar.aspx?ctrl=getElementById(%27ctl00_contents_txtStartDate%27)','calendar','width=180,height=150');return false;" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator4" runat="server" ControlToValidate="txtStartDate" Display="Dynamic" ErrorMessage="Enter the start date" />
        <asp:RangeValidator ID="RangeValidator1" runat="server" ControlToValidate="txtStartDate" Type="Date" MinimumValue="1/1/1900" MaximumValue="12/31/9999" CultureInvariantValues="true" Display="Dynamic" ErrorMessage="Not a date" />
        to <asp:TextBox ID="txtEndDate" runat="server" />
        <img id="Img2" runat="server" alt="Calendar" onclick="window.open('../Utility/calendar.aspx?ctrl=getElementById(%27ctl00_contents_txtEndDate%27)','calendar','width=180,height=150');return false;" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtEndDate" Display="Dynamic" ErrorMessage="Enter the end date" />
        <asp:RangeValidator ID="RangeValidator2" runat="server" ControlToValidate="txtEndDate" Type="Date" MinimumValue="1/1/1900" MaximumValue="12/31/9999" CultureInvariantValues="true" Display="Dynamic" ErrorMessage="Not a date" />
        <asp:Button ID="butRun" runat="server" Text="Run" />
    </p>
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" AutoGenerateColumns="false" EmptyDataText="No usage.">
        <Columns>
            <asp:BoundField DataField="FName" HeaderText="First Name" />
            <asp:BoundField DataField="LName" HeaderText="Last Name" />
            <asp:BoundField DataField="TotalMinutes" HeaderText="Total Minutes" />
            <asp:BoundField DataField="TotalMinutes2" HeaderText="Total Minutes 2" />
            <asp:BoundField DataField="TotalDownload" HeaderText="Total Download" />
            <asp:BoundField DataField="TotalUpload" HeaderText="Total Upload" />
        </Columns>
    </asp:GridView>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT C.FName, C.LName, SUM(U.Minutes) AS TotalMinutes, SUM(U.Minutes2) AS TotalMinutes2, SUM(U.Download) AS TotalDownload, SUM(U.Upload) AS TotalUpload FROM [Usage] AS U WITH (NOLOCK) JOIN Customers AS C WITH (NOLOCK) ON C.ID = U.CustomerID WHERE C.CompanyID = @CompanyID AND U.StopTime &gt;= @StartDate AND U.StopTime &lt; dateadd(d, 1, @EndDate) GROUP BY C.ID, C.FName, C.LName ORDER BY C.LName, C.FName">
        <SelectParameters>
            <asp:ControlParameter Name="StartDate" ControlID="txtStartDate" Type="DateTime" />
            <asp:ControlParameter Name="EndDate" ControlID="txtEndDate" Type="DateTime" />
        </SelectParameters>
    </asp:SqlDataSource>
</asp:Content>
