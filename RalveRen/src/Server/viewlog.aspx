<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Server.ViewLog" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Error Log</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <p>Newest <asp:TextBox ID="txtNumRows" runat="server" Text="50" Columns="5" /> rows
        <asp:Button ID="butRefresh" runat="server" Text="Refresh" OnClick="butRefresh_Click" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtNumRows" ErrorMessage="Required" Display="Dynamic" />
        <asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="txtNumRows" Operator="GreaterThan" ValueToCompare="0" Type="Integer" ErrorMessage="Enter a number above 0" Display="Dynamic" /></p>
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" AutoGenerateColumns="false" EmptyDataText="No errors.">
        <Columns>
            <asp:BoundField DataField="Date" HeaderText="Date" />
            <asp:BoundField DataField="ErrorID" HeaderText="Error" />
            <asp:BoundField DataField="Message" HeaderText="Message" />
        </Columns>
    </asp:GridView>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT TOP (@NumRows) [Date], ErrorID, Message FROM ErrorLog ORDER BY ID DESC">
        <SelectParameters>
            <asp:ControlParameter Name="NumRows" ControlID="txtNumRows" PropertyName="Text" Type="Int32" />
        </SelectParameters>
    </asp:SqlDataSource>
</asp:Content>
