<%@ Page Language="C#" ValidateRequest="false" %>
<!DOCTYPE html>
<html>
<head><title>Error</title></head>
<body>
    <h2>An error occurred</h2>
    <p><%= HttpUtility.HtmlEncode(Request["m"]) %></p>
    <p><a href="Default.aspx">Home</a></p>
</body>
</html>
