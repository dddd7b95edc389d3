<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="true" Inherits="RalveRen.Customers.AutoGen" %>
<asp:Content ContentPlaceHolderID="title" runat="server">Auto Generate Customers</asp:Content>
<asp:Content ContentPlaceHolderID="help" runat="server"><asp:HyperLink ID="lnkHelp" runat="server" Visible="false" /></asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <asp:Panel ID="pnlControls" runat="server">
        <table>
            <tr><td>Serial numbers start at:</td><td><asp:TextBox ID="txtStart" runat="server" />
                <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtStart" ErrorMessage="Required" />
                <asp:CompareValidator ID="CompareValidator3" runat="server" ControlToValidate="txtStart" Type="Integer" Operator="GreaterThanEqual" ValueToCompare="0" ErrorMessage="Must be a number" /></td></tr>
            <tr><td>Number of customers:</td><td><asp:TextBox ID="txtCount" runat="server" />
                <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="txtCount" ErrorMessage="Required" />
                <asp:CompareValidator ID="CompareValidator4" runat="server" ControlToValidate="txtCount" Type="Integer" Operator="GreaterThan" ValueToCompare="0" ErrorMessage="Must be a number above 0" /></td></tr>
            <tr><td>Add the serial number at the:</td><td>
                <asp:RadioButtonList ID="optSerialPos" runat="server" RepeatDirection="Horizontal">
                    <asp:ListItem Value="Beginning" Text="Beginning" Selected="True" />
                    <asp:ListItem Value="End" Text="End" />
                </asp:RadioButtonList></td></tr>
            <tr><td>of:</td><td>
                <asp:RadioButtonList ID="optSerialField" runat="server" RepeatDirection="Horizontal">
                    <asp:ListItem Value="FirstName" Text="First Name" />
                    <asp:ListItem Value="LastName" Text="Last Name" Selected="True" />
                </asp:RadioButtonList></td></tr>
            <tr><td>Login ID populated with:</td><td>
                <asp:RadioButtonList ID="optLoginID" runat="server" RepeatDirection="Horizontal">
                    <asp:ListItem Value="SerialNumber" Text="Serial Number" Selected="True" />
                    <asp:ListItem Value="Password" Text="Password" />
                </asp:RadioButtonList></td></tr>
            <tr><td>Password digits:</td><td><asp:TextBox ID="txtPassLength" runat="server" Text="6" />
                <asp:RequiredFieldValidator ID="RequiredFieldValidator3" runat="server" ControlToValidate="txtPassLength" ErrorMessage="Required" />
                <asp:RangeValidator ID="RangeValidator1" runat="server" ControlToValidate="txtPassLength" Type="Integer" MinimumValue="4" MaximumValue="16" ErrorMessage="From 4 to 16" /></td></tr>
            <tr><td>First Name:</td><td><asp:TextBox ID="txtFirstName" runat="server" MaxLength="20" /></td></tr>
            <tr><td>Last Name:</td><td><asp:TextBox ID="txtLastName" runat="server" MaxLength="20" /></td></tr>
            <tr><td>Service:</td><td>
                <asp:DropDownList ID="drpServices" runat="server" DataSourceID="SqlDataSource1" DataTextField="Name" DataValueField="ID" />
                <asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:MelretroRADIUS %>"
                    SelectCommand="SELECT ID, Name FROM Services WHERE CompanyID = @CompanyID ORDER BY Name"><SelectParameters /></asp:SqlDataSource></td></tr>
            <tr><td>Starting Balance:</td><td><asp:TextBox ID="txtBalance" runat="server" Text="0" />
                <asp:RequiredFieldValidator ID="RequiredFieldValidator5" runat="server" ControlToValidate="txtBalance" ErrorMessage="Required" />
                <asp:CompareValidator ID="CompareValidator5" runat="server" ControlToValidate="txtBalance" Type="Currency" Operator="DataTypeCheck" ErrorMessage="Must be an amount" /></td></tr>
            <tr><td>Start Date:</td><td><asp:TextBox ID="txtStartDate" runat="server" />
                <img id="Img1" runat="server" alt="[Calendar]" onclick="window.open('../Utility/calendar.aspx?ctrl=getElementById(%27ctl00_contents_txtStartDate%27)', '', 'width=250,height=250');" />
                <asp:RangeValidator ID="RangeValidator2" runat="server" ControlToValidate="txtStartDate" Type="Date" MinimumValue="1/1/1900" MaximumValue="12/31/2078" CultureInvariantValues="true" ErrorMessage="Invalid date" /></td></tr>
            <tr><td>Service End Date:</td><td><asp:TextBox ID="txtEndDate" runat="server" />
                <img id="Img2" runat="server" alt="[Calendar]" onclick="window.open('../Utility/calendar.aspx?ctrl=getElementById(%27ctl00_contents_txtEndDate%27)', '', 'width=250,height=250');" />
                <asp:RangeValidator ID="RangeValidator3" runat="server" ControlToValidate="txtEndDate" Type="Date" MinimumValue="1/1/1900" MaximumValue="12/31/2078" CultureInvariantValues="true" ErrorMessage="Invalid date" /></td></tr>
            <tr><td>Concurrent connections:</td><td><asp:TextBox ID="txtMaxCon" runat="server" Text="1" />
                <asp:RequiredFieldValidator ID="RequiredFieldValidator4" runat="server" ControlToValidate="txtMaxCon" ErrorMessage="Required" />
                <asp:CompareValidator ID="CompareValidator2" runat="server" ControlToValidate="txtMaxCon" Type="Integer" Operator="DataTypeCheck" ErrorMessage="Must be a number" /></td></tr>
            <tr><td>First Login ID:</td><td><asp:TextBox ID="txtLogin1" runat="server" /></td></tr>
            <tr><td>Second Login ID:</td><td><asp:TextBox ID="txtLogin2" runat="server" />
                <asp:CompareValidator ID="CompareValidator8" runat="server" ControlToValidate="txtLogin2" ControlToCompare="txtLogin1" Operator="NotEqual" ErrorMessage="Must differ from the first Login ID" /></td></tr>
        </table>
        <p><asp:Label ID="lblMessage" runat="server" ForeColor="Red" /></p>
        <asp:Button ID="btnSubmit" runat="server" Text="Submit" OnClick="btnSubmit_Click" />
    </asp:Panel>
    <asp:Panel ID="pnlConfirm" runat="server" Visible="false">
        <asp:Literal ID="litConfirm" runat="server" />
        <p><asp:Button ID="btnEdit" runat="server" Text="Edit" OnClick="btnEdit_Click" CausesValidation="false" />
            <asp:Button ID="btnContinue" runat="server" Text="Continue" OnClick="btnContinue_Click" CausesValidation="false" /></p>
    </asp:Panel>
    <asp:Panel ID="pnlResults" runat="server" Visible="false">
        <asp:Literal ID="litResults" runat="server" />
    </asp:Panel>
</asp:Content>
