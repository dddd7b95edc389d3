<%@ Page Language="C#" AutoEventWireup="true" Inherits="RalveRen.Services.Attribs" %>
<!DOCTYPE html>
<html>
<head><title>Custom Attributes</title></head>
<body>
    <form id="form1" runat="server">
        <h3>Custom Attributes</h3>
        <asp:HyperLink ID="lnkHelp" runat="server" Visible="false" />
        <p><asp:HyperLink ID="lnkAdd" runat="server" Text="Add" />
            &nbsp;<asp:LinkButton ID="lnkDeleteAll" runat="server" Text="Delete all" OnClick="lnkDeleteAll_Click" /></p>
        <asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" AutoGenerateColumns="false" EnableViewState="false" EmptyDataText="No attributes.">
            <Columns>
                <asp:BoundField DataField="AttribName" HeaderText="Attribute" />
                <asp:BoundField DataField="AttribValue" HeaderText="Value" />
                <asp:BoundField DataField="EvaluateAttribName" HeaderText="If attribute" />
                <asp:TemplateField HeaderText="Condition"><ItemTemplate><%# (RalveRen.Enums.EvaluationType)Convert.ToInt32(Eval("EvaluateType")) %></ItemTemplate></asp:TemplateField>
                <asp:BoundField DataField="EvaluateValue" HeaderText="Condition value" />
                <asp:BoundField DataField="OrderId" HeaderText="Order" />
                <asp:TemplateField>
                    <ItemTemplate><asp:HyperLink runat="server" Text="Edit" NavigateUrl='<%# "editAttrib.aspx?ID=" + Eval("ID") + "&" + Request.QueryString %>' /></ItemTemplate>
                </asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
            SelectCommand="SELECT * FROM CustomAttribs WHERE ServiceID = @ServiceID AND CustomerID = @CustomerID AND ISNULL(PeriodID, 0) = @PeriodID ORDER BY OrderId, ID">
            <SelectParameters>
                <asp:QueryStringParameter Name="ServiceID" QueryStringField="ServiceID" Type="Int32" DefaultValue="0" />
                <asp:QueryStringParameter Name="CustomerID" QueryStringField="CustomerID" Type="Int32" DefaultValue="0" />
                <asp:QueryStringParameter Name="PeriodID" QueryStringField="PeriodID" Type="Int32" DefaultValue="0" />
            </SelectParameters>
        </asp:SqlDataSource>
    </form>
</body>
</html>
