<%@ Page AutoEventWireup="false" CodeBehind="Main.aspx.vb" Inherits="obsaTro.Main" %>
<%@ Register TagPrefix="uc" TagName="verifyadmin" Src="verifyadmin.ascx" %>
<%@ Register TagPrefix="uc" TagName="checkaccess" Src="checkaccess.ascx" %>
<!DOCTYPE html>
<html>
<head><title>obsaTro - Main</title></head>
<body>
    <uc:verifyadmin ID="Verifysessionadmin1" runat="server" />
    <uc:checkaccess ID="checkaccess" runat="server" />
    <h1>Main</h1>
    <form id="loginform" runat="server">
        Login: <asp:TextBox ID="login" runat="server" /><br />
        Password: <asp:TextBox ID="psword" runat="server" TextMode="Password" /><br />
        <asp:CheckBox ID="CheckBox1" runat="server" Text="remember me" /><br />
        <input type="submit" id="button1" runat="server" value="Login" />
    </form>
</body>
</html>
