<%@ Page Language="C#" %>
<%@ Register TagPrefix="lc" Namespace="LoginControl" Assembly="LoginControl" %>
<script runat="server">
void LoggedIn(object sender, EventArgs e) {
	lblResult.Text = "Logged in: " + login.appUser.UserName + " (" + login.appUser.Email + ")";
}
void LoginFailed(object sender, EventArgs e) {
	lblResult.Text = "Login failed.";
}
</script>
<html><head><title>LoginForm example</title></head><body>
<form runat="server">
<lc:LoginForm id="login" runat="server" Application="1" OnSuccess="LoggedIn" OnFailure="LoginFailed" />
<asp:Label id="lblResult" runat="server" />
</form>
</body></html>
