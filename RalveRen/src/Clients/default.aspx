<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Clients._default" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Clients</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <p><asp:HyperLink ID="lnkAdd" runat="server" NavigateUrl="Edit.aspx" Text="Add a client" /></p>
    <asp:DataList ID="dlstCompanies" runat="server" DataSourceID="SqlDataSource1">
        <ItemTemplate><asp:HyperLink runat="server" NavigateUrl='<%# "Edit.aspx?ID=" + Eval("ID") %>' Text='<%# HttpUtility.HtmlEncode(Eval("Name") + " (" + Eval("IP") + ")") %>' /></ItemTemplate>
    </asp:DataList>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT ID, Name, IP FROM Clients ORDER BY Name" />
</asp:Content>
