<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Services.Default" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Services</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <p><asp:HyperLink ID="lnkAdd" runat="server" NavigateUrl="edit.aspx" Text="Add a service" /></p>
    <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" AutoGenerateColumns="false" EmptyDataText="No services.">
        <Columns>
            <asp:TemplateField HeaderText="Name">
                <ItemTemplate><asp:HyperLink runat="server" NavigateUrl='<%# "edit.aspx?ID=" + Eval("ID") %>' Text='<%# HttpUtility.HtmlEncode(Convert.ToString(Eval("Name"))) %>' /></ItemTemplate>
            </asp:TemplateField>
            <asp:BoundField DataField="SignupFee" HeaderText="Signup fee" DataFormatString="{0:0.####}" />
            <asp:BoundField DataField="MonthlyFee" HeaderText="Monthly fee" DataFormatString="{0:0.####}" />
            <asp:CheckBoxField DataField="IsVoIP" HeaderText="VoIP" />
            <asp:CheckBoxField DataField="Disable" HeaderText="Disabled" />
        </Columns>
    </asp:GridView>
    <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
        SelectCommand="SELECT ID, Name, SignupFee, MonthlyFee, IsVoIP, Disable FROM Services WHERE CompanyID = @CompanyID ORDER BY Name" />
</asp:Content>
