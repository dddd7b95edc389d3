<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Operators._default" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Operators</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <p><asp:HyperLink ID="lnkAdd" runat="server" NavigateUrl="Edit.aspx" Text="Add an operator" /></p>
    <asp:DataList ID="dlstCompanies" runat="server" DataSourceID="SqlDataSource1">
        <ItemTemplate><asp:HyperLink runat="server" NavigateUrl='<%# "Edit.aspx?ID=" + Eval("ID") %>' Text='<%# HttpUtility.HtmlEncode(Eval("UserID") + " (" + Eval("Name") + ")") %>' />
            <%# HttpUtility.HtmlEncode(Convert.ToString(Eval("CompanyName"))) %><%# (bool)Eval("Administrator") ? ", administrator" : "" %><%# (bool)Eval("Disable") ? ", disabled" : "" %></ItemTemplate>
    </asp:DataList>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT o.ID, o.UserID, o.Name, c.Name AS CompanyName, o.Administrator, o.Disable FROM Operators o LEFT JOIN Companies c ON c.ID = o.CompanyID ORDER BY o.UserID" />
</asp:Content>
