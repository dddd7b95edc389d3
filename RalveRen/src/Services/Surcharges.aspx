<%@ Page Language="C#" AutoEventWireup="false" Inherits="RalveRen.SurchargesDefault" %>
<!DOCTYPE html>
<html>
<head><title>Surcharges</title></head>
<body>
    <form id="form1" runat="server">
        <h3>Surcharges</h3>
        <p><asp:Button ID="butAdd" runat="server" Text="Add" /></p>
        <asp:DataGrid ID="myDataGrid" runat="server" AutoGenerateColumns="false" DataKeyField="ID" DataSource='<%# myDataView %>'>
            <Columns>
                <asp:BoundColumn DataField="Surcharge" HeaderText="Surcharge" DataFormatString="{0:0.####}" />
                <asp:BoundColumn DataField="SurchType" HeaderText="Type" />
                <asp:TemplateColumn HeaderText="Condition">
                    <ItemTemplate><%# HttpUtility.HtmlEncode(Eval("EvaluateAttribName") + " " + Eval("EvalType") + " " + Eval("EvaluateValue")) %></ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="OrderId" HeaderText="Order" />
                <asp:EditCommandColumn EditText="Edit" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>
