<%@ Page Language="C#" AutoEventWireup="true" Inherits="RalveRen.Services.UploadVoIP" %>
<!DOCTYPE html>
<html>
<head><title>Upload VoIP Prices</title></head>
<body>
    <form id="form1" runat="server">
        <h3>Upload VoIP Prices</h3>
        <asp:HyperLink ID="lnkHelp" runat="server" Visible="false" />
        <asp:Panel ID="pnlControls" runat="server">
            <p>A text file with one <i>code,price</i> line per country code; it replaces the service's prices.</p>
            <asp:FileUpload ID="FileUpload1" runat="server" />
            <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="FileUpload1" ErrorMessage="Select a file" />
            <asp:Button ID="btnUpload" runat="server" Text="Upload" OnClick="btnUpload_Click" />
        </asp:Panel>
        <asp:Label ID="lblMessage" runat="server" ForeColor="Red" Visible="false" />
    </form>
</body>
</html>
