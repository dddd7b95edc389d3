<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.AccessDenied" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Access Denied</asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <p>You are not allowed to open this page.</p>
</asp:Content>
