<%@ Page Language="C#" AutoEventWireup="false" Inherits="RalveRen.Calendar" %>
<!DOCTYPE html>
<html>
<head><title>Select a date</title></head>
<body>
    <form id="form1" runat="server">
        <asp:Calendar ID="Calendar1" runat="server" />
    </form>
</body>
</html>
