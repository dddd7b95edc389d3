<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Services.edit" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Service</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
<asp:Panel ID="Panel1" runat="server">
    <table>
        <tr><td>Name:</td><td><asp:TextBox ID="txtName" runat="server" MaxLength="50" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtName" ErrorMessage="Required" Display="Dynamic" /></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkIsVoIP" runat="server" Text="VoIP service" AutoPostBack="true" /></td></tr>
        <tr><td>Signup fee:</td><td><asp:TextBox ID="txtSignUpFee" runat="server" Text="0" />
            <asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="txtSignUpFee" Operator="DataTypeCheck" Type="Double" ErrorMessage="Enter a number" Display="Dynamic" /></td></tr>
        <tr><td>Monthly fee:</td><td><asp:TextBox ID="txtMonthlyFee" runat="server" Text="0" />
            <asp:CompareValidator ID="CompareValidator2" runat="server" ControlToValidate="txtMonthlyFee" Operator="DataTypeCheck" Type="Double" ErrorMessage="Enter a number" Display="Dynamic" /></td></tr>
        <tr><td>Duration:</td><td><asp:TextBox ID="txtDuration" runat="server" Text="30" />
            <asp:DropDownList ID="drpDurationType" runat="server">
                <asp:ListItem Value="D" Text="Days" />
                <asp:ListItem Value="H" Text="Hours" />
                <asp:ListItem Value="M" Text="Minutes" />
            </asp:DropDownList>
            <asp:CompareValidator ID="CompareValidator5" runat="server" ControlToValidate="txtDuration" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Enter a whole number" Display="Dynamic" /></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkActivateOnFirstLogin" runat="server" Text="Activate on first login" /></td></tr>
        <tr><td>Billing mode:</td><td><asp:RadioButtonList ID="radBillingMode" runat="server" RepeatDirection="Horizontal">
                <asp:ListItem Value="Credit" Selected="True" />
                <asp:ListItem Value="Debit" />
            </asp:RadioButtonList></td></tr>
        <tr><td>Billing day:</td><td><asp:TextBox ID="txtBillingDay" runat="server" Text="0" />
            <asp:CompareValidator ID="CompareValidator6" runat="server" ControlToValidate="txtBillingDay" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Enter a whole number" Display="Dynamic" /></td></tr>
        <tr><td>Max connections:</td><td><asp:TextBox ID="txtMaxConnections" runat="server" Text="1" />
            <asp:CompareValidator ID="CompareValidator12" runat="server" ControlToValidate="txtMaxConnections" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Enter a whole number" Display="Dynamic" /></td></tr>
        <tr><td>Max logins:</td><td><asp:TextBox ID="txtMaxLogin" runat="server" Text="1" />
            <asp:CompareValidator ID="CompareValidator13" runat="server" ControlToValidate="txtMaxLogin" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Enter a whole number" Display="Dynamic" /></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkDisable" runat="server" Text="Disabled" /></td></tr>
        <tr><td>EAP type:</td><td><asp:DropDownList ID="drpEAPType" runat="server">
                <asp:ListItem Value="0" Text="None" />
                <asp:ListItem Value="4" Text="EAP-MD5" />
                <asp:ListItem Value="13" Text="EAP-TLS" />
                <asp:ListItem Value="26" Text="EAP-MSCHAP-V2" />
            </asp:DropDownList></td></tr>
        <tr><td></td><td><asp:Button ID="btnAttribs" runat="server" Text="Custom attributes" CausesValidation="false" /></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkSurcharges" runat="server" Text="Enable surcharges" />
            <asp:Button ID="btnSurcharges" runat="server" Text="Surcharges" CausesValidation="false" /></td></tr>
    </table>
    <asp:Panel ID="pnlPrimary" runat="server" GroupingText="Period 1">
        <table>
            <tr><td>Start time:</td><td><asp:TextBox ID="txtStartTime" runat="server" Text="00:00" />
                <asp:RegularExpressionValidator ID="RegularExpressionValidator1" runat="server" ControlToValidate="txtStartTime" ValidationExpression="([01]?\d|2[0-3]):[0-5]\d(:[0-5]\d)?" ErrorMessage="hh:mm" Display="Dynamic" /></td></tr>
            <tr><td>End time:</td><td><asp:TextBox ID="txtEndTime" runat="server" Text="23:59:59" />
                <asp:RegularExpressionValidator ID="RegularExpressionValidator2" runat="server" ControlToValidate="txtEndTime" ValidationExpression="([01]?\d|2[0-3]):[0-5]\d(:[0-5]\d)?" ErrorMessage="hh:mm" Display="Dynamic" /></td></tr>
            <tr><td>Minute fee:</td><td><asp:TextBox ID="txtMinuteFee" runat="server" Text="0" />
                <asp:HyperLink ID="lnkVoIPPrices" runat="server" NavigateUrl="#" Text="VoIP prices" />
                <asp:CompareValidator ID="CompareValidator8" runat="server" ControlToValidate="txtMinuteFee" Operator="DataTypeCheck" Type="Double" ErrorMessage="Enter a number" Display="Dynamic" /></td></tr>
            <tr><td>Minimum time:</td><td><asp:TextBox ID="txtMinTime" runat="server" Text="0" />
                <asp:CompareValidator ID="CompareValidator7" runat="server" ControlToValidate="txtMinTime" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Enter a whole number" Display="Dynamic" /></td></tr>
            <tr><td>KByte fee:</td><td><asp:TextBox ID="txtKByteFee" runat="server" Text="0" />
                <asp:CompareValidator ID="CompareValidator9" runat="server" ControlToValidate="txtKByteFee" Operator="DataTypeCheck" Type="Double" ErrorMessage="Enter a number" Display="Dynamic" /></td></tr>
            <tr><td></td><td><asp:Button ID="btnPeriod1Attribs" runat="server" Text="Period 1 attributes" CausesValidation="false" /></td></tr>
        </table>
    </asp:Panel>
    <asp:Panel ID="pnlSecondary" runat="server" GroupingText="Period 2 (the rest of the day)">
        <table>
            <tr><td>Minute fee:</td><td><asp:TextBox ID="txtMinuteFee2" runat="server" Text="0" />
                <asp:CompareValidator ID="CompareValidator10" runat="server" ControlToValidate="txtMinuteFee2" Operator="DataTypeCheck" Type="Double" ErrorMessage="Enter a number" Display="Dynamic" /></td></tr>
            <tr><td>Minimum time:</td><td><asp:TextBox ID="txtMinTime2" runat="server" Text="0" />
                <asp:CompareValidator ID="CompareValidator11" runat="server" ControlToValidate="txtMinTime2" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Enter a whole number" Display="Dynamic" /></td></tr>
            <tr><td></td><td><asp:Button ID="btnPeriod2Attribs" runat="server" Text="Period 2 attributes" CausesValidation="false" /></td></tr>
        </table>
    </asp:Panel>
    <asp:Panel ID="pnlDeductions" runat="server" GroupingText="Deductions">
        <table>
            <tr><td>First call fee:</td><td><asp:TextBox ID="txtFirstCallFee" runat="server" Text="0" />
                <asp:CompareValidator ID="CompareValidator4" runat="server" ControlToValidate="txtFirstCallFee" Operator="DataTypeCheck" Type="Double" ErrorMessage="Enter a number" Display="Dynamic" /></td></tr>
            <tr><td>Connection fee:</td><td><asp:TextBox ID="txtConnectionFee" runat="server" Text="0" />
                <asp:CompareValidator ID="Comparevalidator14" runat="server" ControlToValidate="txtConnectionFee" Operator="DataTypeCheck" Type="Double" ErrorMessage="Enter a number" Display="Dynamic" /></td></tr>
            <tr><td>Maintenance fee:</td><td><asp:TextBox ID="txtMaintenanceFee" runat="server" Text="0" />
                <asp:CompareValidator ID="CompareValidator3" runat="server" ControlToValidate="txtMaintenanceFee" Operator="DataTypeCheck" Type="Double" ErrorMessage="Enter a number" Display="Dynamic" /></td></tr>
            <tr><td>Every (days):</td><td><asp:TextBox ID="txtMaintenanceDays" runat="server" Text="0" />
                <asp:CompareValidator ID="CompareValidator15" runat="server" ControlToValidate="txtMaintenanceDays" Operator="DataTypeCheck" Type="Integer" ErrorMessage="Enter a whole number" Display="Dynamic" /></td></tr>
        </table>
    </asp:Panel>
    <p><asp:Button ID="btnSave" runat="server" Text="Save" OnClick="btnSave_Click" />
        <asp:Button ID="btnDelete" runat="server" Text="Delete" CausesValidation="false" OnClick="btnDelete_Click" />
        <asp:Literal ID="litMessage" runat="server" /></p>
</asp:Panel>
</asp:Content>
