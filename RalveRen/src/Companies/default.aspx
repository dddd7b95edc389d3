<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Companies._default" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Companies</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <p><asp:HyperLink ID="lnkAdd" runat="server" NavigateUrl="edit.aspx" Text="Add a company" /></p>
    <asp:DataList ID="dlstCompanies" runat="server" DataSourceID="SqlDataSource1">
        <ItemTemplate><asp:HyperLink runat="server" NavigateUrl='<%# "edit.aspx?ID=" + Eval("ID") %>' Text='<%# HttpUtility.HtmlEncode(Convert.ToString(Eval("Name"))) %>' /></ItemTemplate>
    </asp:DataList>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT ID, Name FROM Companies ORDER BY Name" />
</asp:Content>
