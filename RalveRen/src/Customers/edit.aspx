<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Customers.edit" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Customer</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <table>
        <tr><td>First Name:</td><td><asp:TextBox ID="txtFirstName" runat="server" MaxLength="30" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtFirstName" ErrorMessage="Required" /></td></tr>
        <tr><td>Middle Name:</td><td><asp:TextBox ID="txtMiddleName" runat="server" MaxLength="30" /></td></tr>
        <tr><td>Last Name:</td><td><asp:TextBox ID="txtLastName" runat="server" MaxLength="30" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="txtLastName" ErrorMessage="Required" /></td></tr>
        <tr><td>Address:</td><td><asp:TextBox ID="txtAddress1" runat="server" MaxLength="50" /></td></tr>
        <tr><td></td><td><asp:TextBox ID="txtAddress2" runat="server" MaxLength="50" /></td></tr>
        <tr><td>City:</td><td><asp:TextBox ID="txtCity" runat="server" MaxLength="50" /></td></tr>
        <tr><td>State:</td><td><asp:TextBox ID="txtState" runat="server" MaxLength="50" /></td></tr>
        <tr><td>ZIP:</td><td><asp:TextBox ID="txtZIP" runat="server" MaxLength="50" /></td></tr>
        <tr><td>Phone:</td><td><asp:TextBox ID="txtPhone" runat="server" MaxLength="50" /></td></tr>
        <tr><td>Fax:</td><td><asp:TextBox ID="txtFax" runat="server" MaxLength="50" /></td></tr>
        <tr><td>Email:</td><td><asp:TextBox ID="txtEmail" runat="server" MaxLength="50" /></td></tr>
        <tr><td>Identification Number:</td><td><asp:TextBox ID="txtIdentificationNumber" runat="server" MaxLength="50" /></td></tr>
        <tr><td>Birth Date:</td><td><asp:TextBox ID="txtBirthDate" runat="server" />
            <asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="txtBirthDate" Type="Date" Operator="DataTypeCheck" ErrorMessage="Invalid date" /></td></tr>
        <tr><td>Start Date:</td><td><asp:TextBox ID="txtStartDate" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="txtStartDate" ErrorMessage="Required" />
            <asp:CompareValidator ID="CompareValidator2" runat="server" ControlToValidate="txtStartDate" Type="Date" Operator="DataTypeCheck" ErrorMessage="Invalid date" /></td></tr>
        <tr><td>End Date:</td><td><asp:TextBox ID="txtEndDate" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator4" runat="server" ControlToValidate="txtEndDate" ErrorMessage="Required" />
            <asp:CompareValidator ID="CompareValidator3" runat="server" ControlToValidate="txtEndDate" Type="Date" Operator="DataTypeCheck" ErrorMessage="Invalid date" /></td></tr>
        <tr><td>Max. Connections:</td><td><asp:TextBox ID="txtMaxConn" runat="server" Text="1" />
            <asp:CompareValidator ID="CompareValidator4" runat="server" ControlToValidate="txtMaxConn" Type="Integer" Operator="DataTypeCheck" ErrorMessage="Must be a number" /></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkDisable" runat="server" Text="Disabled" />
            <asp:CheckBox ID="chkUseIPPool" runat="server" Text="Use IP Pool" /></td></tr>
        <tr><td>Service:</td><td><asp:Label ID="lblService" runat="server" /></td></tr>
        <tr><td>Balance:</td><td><asp:Label ID="lblBalance" runat="server" /></td></tr>
    </table>
    <p><asp:Button ID="btnSave" runat="server" Text="Save" OnClick="btnSave_Click" />
        <asp:Button ID="btnDelete" runat="server" Text="Delete" OnClick="btnDelete_Click" CausesValidation="false"
            OnClientClick="return confirm('Do you really want to delete this record?');" /></p>
    <asp:Panel ID="pnlCustomer" runat="server" Visible="false">
        <p><asp:HyperLink ID="lnkService" runat="server" Text="Service and Payment" onclick="window.open(this.href, '', 'width=500,height=450'); return false;" />
            | <asp:HyperLink ID="lnkPayments" runat="server" Text="Payments" onclick="window.open(this.href, '', 'width=600,height=400'); return false;" />
            | <asp:HyperLink ID="lnkAttribs" runat="server" Text="Custom Attributes" onclick="window.open(this.href, '', 'width=700,height=450'); return false;" /></p>
        <h3>Logins</h3>
        <p><asp:HyperLink ID="lnkAddLogin" runat="server" Text="Add Login" onclick="window.open(this.href, '', 'width=450,height=300'); return false;" /></p>
        <asp:GridView ID="grdLogins" runat="server" DataSourceID="SqlDataSource1" AutoGenerateColumns="false" EmptyDataText="No logins.">
            <Columns>
                <asp:TemplateField HeaderText="Login ID"><ItemTemplate>
                    <a href='editLoginID.aspx?CustomerID=<%# Eval("CustomerID") %>&amp;ID=<%# Eval("ID") %>' onclick="window.open(this.href, '', 'width=450,height=300'); return false;"><%# HttpUtility.HtmlEncode(Eval("LoginID")) %></a>
                </ItemTemplate></asp:TemplateField>
            </Columns>
        </asp:GridView>
        <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
            SelectCommand="SELECT ID, CustomerID, LoginID FROM Logins WHERE CustomerID = @CustomerID ORDER BY LoginID">
            <SelectParameters>
                <asp:QueryStringParameter Name="CustomerID" QueryStringField="ID" Type="Int32" />
            </SelectParameters>
        </asp:SqlDataSource>
    </asp:Panel>
</asp:Content>
