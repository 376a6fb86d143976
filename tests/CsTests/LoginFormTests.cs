/*
 * A fresh LoginForm is built for each test, because xUnit creates a new class instance per test.
 * Each test walks the control tree to find buttons, text boxes and labels, and clicks a button by
 * invoking its non-public OnClick through reflection, so the handlers run without a page or
 * postback.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Web.UI;
using System.Web.UI.WebControls;
using LoginControl;
using Xunit;

// 006's control driven through its members and events, its buttons clicked by raising their Click.
public class LoginFormTests
{
	readonly LoginForm form = new LoginForm { Application = "1" };

	public LoginFormTests()
	{
		Assert.Equal("User ID:", form.UserIDLabel);
	}

	static IEnumerable<Control> All(Control control)
	{
		// Lists parent before children, in tree order, so boxes[0] and boxes[1] in the login test
		// are the first two text boxes added.
		return new[] { control }.Concat(control.Controls.Cast<Control>().SelectMany(All));
	}

	void Click(string text)
	{
		var button = All(form).OfType<Button>().Single(b => b.Text == text);
		typeof(Button).GetMethod("OnClick", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(button, new object[] { EventArgs.Empty });
	}

	string Shown()
	{
		// Labels and table cells give their text, and buttons give their text in brackets; empty
		// strings are dropped before joining with "|".
		return string.Join("|", All(form).Select(c => c is Label ? ((Label)c).Text : c is Button ? "[" + ((Button)c).Text + "]" : c is TableCell ? ((TableCell)c).Text : "").Where(t => t != ""));
	}

	[Theory]
	[InlineData("Password1", "Success App1User App1User@noemail.example")]
	[InlineData("Password2", "Failure")]
	public void LoginRaisesSuccessWithTheUserOrFailure(string password, string expected)
	{
		string raised = null;
		// form.appUser is read when Success fires, after the login has filled it in.
		form.Success += (sender, e) => raised = "Success " + form.appUser.UserName + " " + form.appUser.Email;
		form.Failure += (sender, e) => raised = "Failure";
		var boxes = All(form).OfType<TextBox>().ToList();
		boxes[0].Text = "App1User";
		boxes[1].Text = password;
		Click("Login");
		Assert.Equal(expected, raised);
	}

	[Fact]
	public void ChangePasswordShowsTheNewPasswordFormAndSaveReturnsWithAMessage()
	{
		Click("Change Password");
		Assert.Equal("User ID:|Current Password:|New Password:|Confirm Password:|[Save Password]|[Cancel]", Shown());
		Click("Save Password");
		Assert.Equal("User ID:|Password:|[Login]|[Change Password]|Password successfully changed.", Shown());
	}

	[Fact]
	public void ButtonTextReadsLoginWhenTheControlStartsInPasswordChangeMode()
	{
		var changing = new LoginForm();
		// As on a postback from the password-change form, whose view state holds the mode.
		((StateBag)typeof(Control).GetProperty("ViewState", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(changing))["ChangePWD"] = true;
		changing.ButtonText = "Sign in";
		// In password-change mode the setter's value is not kept, and the text stays "Login".
		Assert.Equal("Login", changing.ButtonText);
	}

	[Fact]
	public void CancelReturnsToTheLoginFormWithNoMessage()
	{
		Click("Change Password");
		Click("Cancel");
		Assert.Equal("User ID:|Password:|[Login]|[Change Password]", Shown());
	}
}
