<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Default" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Home</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <p>Welcome, <asp:LoginName ID="LoginName1" runat="server" />. Choose a task from the menu.</p>
</asp:Content>
