<%@ Page Language="C#" MasterPageFile="~/RalveRen.Master" AutoEventWireup="false" Inherits="RalveRen.settings" %>
<asp:Content ContentPlaceHolderID="title" runat="server">RADIUS Settings</asp:Content>
<asp:Content ContentPlaceHolderID="contents" runat="server">
    <table>
        <tr><th colspan="2">Server</th></tr>
        <tr><td>Server IP</td><td><asp:TextBox ID="txtServerIP" runat="server" />
            <asp:RegularExpressionValidator ID="RegularExpressionValidator2" runat="server" ControlToValidate="txtServerIP" ValidationExpression="(\d{1,3}\.){3}\d{1,3}" ErrorMessage="Enter an IP address" Display="Dynamic" /></td></tr>
        <tr><td>Authentication port</td><td><asp:TextBox ID="txtAuth_Port" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="txtAuth_Port" ErrorMessage="Required" Display="Dynamic" />
            <asp:RangeValidator ID="RangeValidator1" runat="server" ControlToValidate="txtAuth_Port" Type="Integer" MinimumValue="1" MaximumValue="65535" ErrorMessage="1 to 65535" Display="Dynamic" /></td></tr>
        <tr><td>Accounting port</td><td><asp:TextBox ID="txtAcc_Port" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="txtAcc_Port" ErrorMessage="Required" Display="Dynamic" />
            <asp:RangeValidator ID="RangeValidator2" runat="server" ControlToValidate="txtAcc_Port" Type="Integer" MinimumValue="1" MaximumValue="65535" ErrorMessage="1 to 65535" Display="Dynamic" /></td></tr>
        <tr><td>RADIUS service computer</td><td><asp:TextBox ID="txtMachineName" runat="server" />
            <asp:RequiredFieldValidator ID="Requiredfieldvalidator3" runat="server" ControlToValidate="txtMachineName" ErrorMessage="Required" Display="Dynamic" /></td></tr>
        <tr><td>SMTP server</td><td><asp:TextBox ID="txtSMTP" runat="server" /></td></tr>
        <tr><td>Accounting interim interval (seconds)</td><td><asp:TextBox ID="txtAcctInterimInterval" runat="server" />
            <asp:RangeValidator ID="Rangevalidator3" runat="server" ControlToValidate="txtAcctInterimInterval" Type="Integer" MinimumValue="0" MaximumValue="2147483647" ErrorMessage="A number of seconds" Display="Dynamic" /></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkEnableProxy" runat="server" Text="Enable proxy" /></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkPacketLog" runat="server" Text="Packet log" /></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkDisconnectMessage" runat="server" Text="Enable disconnect messages" /></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkSecurity" runat="server" Text="Security information required" /></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkBySeconds" runat="server" Text="Charge by seconds" /></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkCustomAttribs" runat="server" Text="Load custom attributes" /></td></tr>
        <tr><th colspan="2">VoIP</th></tr>
        <tr><td></td><td><asp:CheckBox ID="chkEnableVoIP" runat="server" Text="Enable VoIP" /></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkVoIPPassword" runat="server" Text="Check VoIP password" /></td></tr>
        <tr><td>Charged disconnect causes (Q.931)</td><td><asp:TextBox ID="txtQ931" runat="server" />
            <asp:RegularExpressionValidator ID="RegularExpressionValidator3" runat="server" ControlToValidate="txtQ931" ValidationExpression="[0-9A-Fa-f]+(,[0-9A-Fa-f]+)*" ErrorMessage="Codes separated by commas" Display="Dynamic" /></td></tr>
        <tr><td>Call origin</td><td><asp:DropDownList ID="drpCallOrigin" runat="server">
            <asp:ListItem Value="answer" /><asp:ListItem Value="originate" /></asp:DropDownList></td></tr>
        <tr><td>Call type</td><td><asp:DropDownList ID="drpCallType" runat="server">
            <asp:ListItem Value="VoIP" /><asp:ListItem Value="Telephony" /></asp:DropDownList></td></tr>
        <tr><th colspan="2">Logging</th></tr>
        <tr><td>Log mode</td><td><asp:DropDownList ID="drpLogMode" runat="server">
            <asp:ListItem Value="0" Text="Off" /><asp:ListItem Value="1" Text="Errors" /><asp:ListItem Value="2" Text="Warnings" />
            <asp:ListItem Value="3" Text="Information" /><asp:ListItem Value="4" Text="Verbose" /></asp:DropDownList></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkLogInDB" runat="server" Text="Log errors in the database" /></td></tr>
        <tr><th colspan="2">Authentication</th></tr>
        <tr><td></td><td><asp:CheckBox ID="chkPAP" runat="server" Text="PAP" /> <asp:CheckBox ID="chkCHAP" runat="server" Text="CHAP" />
            <asp:CheckBox ID="chkMSCHAP" runat="server" Text="MS-CHAP" /> <asp:CheckBox ID="chkMSCHAP2" runat="server" Text="MS-CHAP v2" />
            <asp:CheckBox ID="chkEAP_MD5" runat="server" Text="EAP-MD5" /> <asp:CheckBox ID="chkEAP_TLS" runat="server" Text="EAP-TLS" />
            <asp:CheckBox ID="chkEAP_MSCHAP_V2" runat="server" Text="EAP-MS-CHAP v2" /></td></tr>
        <tr><td></td><td><asp:CheckBox ID="chkMPPE" runat="server" Text="Enable MPPE" />
            <asp:CheckBox ID="chkMPPE40" runat="server" Text="40 bit" /> <asp:CheckBox ID="chkMPPE128" runat="server" Text="128 bit" /></td></tr>
        <tr><td>MPPE policy</td><td><asp:DropDownList ID="drpMPPEPolicy" runat="server">
            <asp:ListItem Value="1" Text="Encryption allowed" /><asp:ListItem Value="2" Text="Encryption required" /></asp:DropDownList></td></tr>
        <tr><th colspan="2">Notifications</th></tr>
        <tr><td></td><td><asp:CheckBox ID="chkEnableNotif" runat="server" Text="Enable e-mail notifications" /></td></tr>
        <tr><td>Start time (hh:mm)</td><td><asp:TextBox ID="txtNotifStartTime" runat="server" />
            <asp:RegularExpressionValidator ID="RegularExpressionValidator1" runat="server" ControlToValidate="txtNotifStartTime" ValidationExpression="([01]?\d|2[0-3]):[0-5]\d" ErrorMessage="hh:mm" Display="Dynamic" /></td></tr>
        <tr><td>Days before service end</td><td><asp:TextBox ID="txtNotifDaysBefor" runat="server" />
            <asp:CompareValidator ID="CompareValidator2" runat="server" ControlToValidate="txtNotifDaysBefor" Operator="DataTypeCheck" Type="Integer" ErrorMessage="A number of days" Display="Dynamic" /></td></tr>
        <tr><td>Balance less than</td><td><asp:TextBox ID="txtNotifBalance" runat="server" />
            <asp:CompareValidator ID="CompareValidator1" runat="server" ControlToValidate="txtNotifBalance" Operator="DataTypeCheck" Type="Double" ErrorMessage="An amount" Display="Dynamic" /></td></tr>
    </table>
    <p><asp:Button ID="butApply" runat="server" Text="Save" />
        <asp:Button ID="butReload" runat="server" Text="Server commands" CausesValidation="false" />
        <asp:Label ID="lblSaved" runat="server" Visible="false" EnableViewState="false" Text="Saved. Reload the server's settings on the server commands page." /></p>
</asp:Content>
