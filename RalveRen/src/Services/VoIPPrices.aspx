<%@ Page Language="C#" AutoEventWireup="false" Inherits="RalveRen.VoIPPricesDefault" %>
<!DOCTYPE html>
<html>
<head><title>VoIP Prices</title></head>
<body>
    <form id="form1" runat="server">
        <h3>VoIP Prices</h3>
        <p><asp:HyperLink ID="lnkGoBack" runat="server" Text="Back to the service" /></p>
        <p><asp:Button ID="butAdd" runat="server" Text="Add" />
            <input type="button" id="btnUpload" runat="server" value="Upload" />
            <asp:Button ID="btnDeleteAll" runat="server" Text="Delete all" /></p>
        <asp:DataGrid ID="DataGrid1" runat="server" AutoGenerateColumns="false" DataKeyField="ID" DataSource='<%# DataSet1 %>'>
            <Columns>
                <asp:TemplateColumn HeaderText="Country code">
                    <ItemTemplate><%# HttpUtility.HtmlEncode(Convert.ToString(Eval("CountryCode"))) %></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="Price" HeaderText="Price" DataFormatString="{0:0.####}" />
                <asp:EditCommandColumn EditText="Edit" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
