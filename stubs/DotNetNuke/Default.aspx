<%@ Page Inherits="DotNetNuke.Framework.DefaultPage" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head><title>Home</title></head>
<body>
    <form runat="server">
        <h1>Home</h1>
        <asp:Panel ID="ContainerPanel" runat="server" />
    </form>
</body>
</html>
