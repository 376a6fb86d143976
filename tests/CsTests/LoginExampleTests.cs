/*
 * Loads the page once, then posts its hidden fields back with different inputs, so each post
 * starts from the same form state.
 */
using Xunit;

// 006's example page, served on port 8081 by ./serve, clicked through as a browser does.
public class LoginExampleTests
{
	const string Page = "http://localhost:8081/default.aspx";

	[Fact]
	public void ShowsWhoLoggedInOrThatTheLoginFailedAndChangesPasswords()
	{
		var page = Web.Get(Page);
		Assert.Contains("<span id=\"lblResult\">Logged in: App1User (App1User@noemail.example)</span>",
			Web.Post(Page, page, "login$ctl02", "App1User", "login$ctl04", "Password1", "login$ctl05", "Login"));
		Assert.Contains("<span id=\"lblResult\">Login failed.</span>",
			Web.Post(Page, page, "login$ctl02", "App1User", "login$ctl04", "nope", "login$ctl05", "Login"));
		var change = Web.Post(Page, page, "login$ctl06", "Change Password");
		Assert.Contains("New Password:", change);
		Assert.Contains("Password successfully changed.", Web.Post(Page, change, "login$ctl09", "Save Password"));
		// Cancel is posted from the change form's page, not the page Save returned, so both posts
		// start in change mode.
		Assert.DoesNotContain("New Password:", Web.Post(Page, change, "login$ctl10", "Cancel"));
	}
}
