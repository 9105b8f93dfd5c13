<%@ Page Inherits="Account_Login" AutoEventWireup="false" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <meta charset="utf-8" />
    <title>Вход</title>
</head>
<body>
    <form id="form1" runat="server">
        <p>Имя пользователя: <asp:TextBox ID="TextBox1" runat="server" /></p>
        <p>Пароль: <asp:TextBox ID="TextBox2" runat="server" TextMode="Password" /></p>
        <p><asp:Button ID="Button1" runat="server" Text="Войти" /></p>
        <p><asp:Label ID="Label1" runat="server" /></p>
    </form>
</body>
</html>
