<%@ Page AutoEventWireup="false" CodeBehind="index.aspx.vb" Inherits="obsaTro.index" %>
<!DOCTYPE html>
<html>
<head><title>obsaTro</title></head>
<body>
    <form id="loginform" runat="server">
        Login: <asp:TextBox ID="login" runat="server" /><br />
        Password: <asp:TextBox ID="psword" runat="server" TextMode="Password" /><br />
        <asp:CheckBox ID="CheckBox1" runat="server" Text="remember me" /><br />
        <input type="submit" id="button1" runat="server" value="Login" />
    </form>
</body>
</html>
