<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Reports.packetlog" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Packet Log</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <p>
        From <asp:TextBox ID="txtStartDate" runat="server" />
        <img alt="Calendar" onclick="window.open('../Utility/calendar.aspx?ctrl=getElementById(%27ctl00_contents_txtStartDate%27)','calendar','width=180,height=150');return false;" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator4" runat="server" ControlToValidate="txtStartDate" Display="Dynamic" ErrorMessage="Enter the start date" />
        <asp:RangeValidator ID="RangeValidator1" runat="server" ControlToValidate="txtStartDate" Type="Date" MinimumValue="1/1/1900" MaximumValue="12/31/9999" CultureInvariantValues="true" Display="Dynamic" ErrorMessage="Not a date" />
        to <asp:TextBox ID="txtEndDate" runat="server" />
        <img id="Img1" runat="server" alt="Calendar" onclick="window.open('../Utility/calendar.aspx?ctrl=getElementById(%27ctl00_contents_txtEndDate%27)','calendar','width=180,height=150');return false;" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtEndDate" Display="Dynamic" ErrorMessage="Enter the end date" />
        <asp:RangeValidator ID="RangeValidator2" runat="server" ControlToValidate="txtEndDate" Type="Date" MinimumValue="1/1/1900" MaximumValue="12/31/9999" CultureInvariantValues="true" Display="Dynamic" ErrorMessage="Not a date" />
        <asp:Button ID="butRun" runat="server" Text="Run" />
    </p>
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" AutoGenerateColumns="false" AllowPaging="true" PageSize="50" EmptyDataText="No packets.">
        <Columns>
            <asp:BoundField DataField="Date" HeaderText="Date" />
            <asp:BoundField DataField="PacketType" HeaderText="Packet Type" />
            <asp:BoundField DataField="ClientIP" HeaderText="Client IP" />
            <asp:BoundField DataField="UserName" HeaderText="User Name" />
            <asp:BoundField DataField="TargetIP" HeaderText="Target IP" />
            <asp:BoundField DataField="Length" HeaderText="Length" />
            <asp:BoundField DataField="Attributes" HeaderText="Attributes" />
        </Columns>
    </asp:GridView>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT P.[Date], P.PacketType, P.ClientIP, P.UserName, P.TargetIP, P.Length, P.Attributes FROM PacketLog AS P WITH (NOLOCK) JOIN Logins AS L WITH (NOLOCK) ON L.LoginID = P.UserName JOIN Customers AS C WITH (NOLOCK) ON C.ID = L.CustomerID WHERE C.CompanyID = @CompanyID AND P.[Date] &gt;= @StartDate AND P.[Date] &lt; dateadd(d, 1, @EndDate) ORDER BY P.[Date]">
        <SelectParameters>
            <asp:ControlParameter Name="StartDate" ControlID="txtStartDate" Type="DateTime" />
            <asp:ControlParameter Name="EndDate" ControlID="txtEndDate" Type="DateTime" />
        </SelectParameters>
    </asp:SqlDataSource>
</asp:Content>
