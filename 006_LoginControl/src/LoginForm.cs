using System;
using System.Web.UI;
using System.Web.UI.WebControls;
using System.ComponentModel;
using SampleUser;

namespace LoginControl {
	/// <summary>
	/// Child controls are built in code, and CreateChildControls clears any declared content.
	/// </summary>
	[ParseChildren(true)]
	public class LoginForm : Control, INamingContainer {
		// Properties and methods
		// Create a private user object.
		User _retUser;
		/// <summary>
		/// Null until VerifyUser runs; set to a new empty User on every login attempt, with fields
		/// filled only on success.
		/// </summary>
		public User appUser { get { return this._retUser; } }

		// The application string identifies the application.
		string _applicationID;
		/// <summary>
		/// Write-only; it selects which sample account set VerifyUser checks.
		/// </summary>
		public string Application { 
			set {
				_applicationID = value;
			}
		}

		// Child controls.
		Table table;
		Label lblUsername;
		Label lblPassword;
		Label lblNewPassword;
		Label lblConfirmPassword;
		TextBox txtUserName;
		TextBox txtPassword;
		TextBox txtNewPassword;
		TextBox txtConfirmPassword;
		Button btnLogIn;
		Button btnChangePWD;
		Button btnCancel;
		Button btnSavePWD;

		// Success and Failure events.
		public event EventHandler Success;
		protected virtual void OnSuccess(EventArgs e) {
			if (Success != null)
				Success(this, e);
		}

		public event EventHandler Failure;
		protected virtual void OnFailure(EventArgs e) {
			if (Failure != null)
				Failure(this, e);
		}

		// Initialize the Login Form.
		protected override void CreateChildControls() {
			// Clear controls collection -- ignore what is already declared.
			Controls.Clear();

			// Create a table for the login prompts.
			table = new Table();

			// First we need a User ID row.
			TableRow tr = new TableRow();
			TableCell tc = new TableCell();
	        tc.Font.Bold = true;
            lblUsername = new Label();
            lblUsername.Text = "User ID:";
			tc.Controls.Add(lblUsername);
			tr.Controls.Add(tc);
			tc = new TableCell();
			txtUserName = new TextBox();
			tc.Controls.Add(txtUserName);
			tr.Controls.Add(tc);
			table.Controls.Add(tr);

			// We need a Password row.
			tr = new TableRow();
			tc = new TableCell();
			tc.Font.Bold = true;
            lblPassword = new Label();

			// Missing "ChangePWD" means a first request, so it starts in login mode; the casts to
			// bool below would throw on null without this default.
			if (ViewState["ChangePWD"]==null) {
				ViewState["ChangePWD"] = false;
			}

            // The same field is used for the current password in change mode, so only its label
            // differs.
            if ((bool)ViewState["ChangePWD"] == false) {
                lblPassword.Text = "Password:";
            }
            else { 
                lblPassword.Text = "Current Password:";
            }

			tc.Controls.Add(lblPassword);
            tr.Controls.Add(tc);
			tc = new TableCell();
			txtPassword = new TextBox();
			txtPassword.TextMode = TextBoxMode.Password;
			tc.Controls.Add(txtPassword);
			tr.Controls.Add(tc);
			table.Controls.Add(tr);

			if ((bool)ViewState["ChangePWD"]==true) {
			   // We need a new Password row.
			   tr = new TableRow();
			   tc = new TableCell();
			   tc.Font.Bold = true;
               lblNewPassword = new Label();
               lblNewPassword.Text = "New Password:";
			   tc.Controls.Add(lblNewPassword);
			   tr.Controls.Add(tc);
			   tc = new TableCell();
			   txtNewPassword = new TextBox();
			   txtNewPassword.TextMode = TextBoxMode.Password;
			   tc.Controls.Add(txtNewPassword);
			   tr.Controls.Add(tc);
			   table.Controls.Add(tr);

			   // We need a Confirm Password row.
			   tr = new TableRow();
			   tc = new TableCell();
			   tc.Font.Bold = true;
               lblConfirmPassword = new Label();
			   lblConfirmPassword.Text = "Confirm Password:";
			   tc.Controls.Add(lblConfirmPassword);
			   tr.Controls.Add(tc);
			   tc = new TableCell();
			   txtConfirmPassword = new TextBox();
			   txtConfirmPassword.TextMode = TextBoxMode.Password;
			   tc.Controls.Add(txtConfirmPassword);
			   tr.Controls.Add(tc);
			   table.Controls.Add(tr);
			} 

			// We need a row with the login and cancel buttons.
			tr = new TableRow();
			tc = new TableCell();
			tc.HorizontalAlign = HorizontalAlign.Center;
			tc.ColumnSpan = 2;
			// Only one pair of buttons exists at a time, so btnLogIn is null while in
			// password-change mode.
			if ((bool)ViewState["ChangePWD"]) {
				// The password-change version includes save and cancel buttons.
			    btnSavePWD = new Button();
			    btnSavePWD.Text = "Save Password";
			    btnSavePWD.Click += new EventHandler(SavePassword);
				tc.Controls.Add(btnSavePWD);
				
			    btnCancel = new Button();
			    btnCancel.Text = "Cancel";
			    btnCancel.Click += new EventHandler(CancelPassword);
				tc.Controls.Add(btnCancel);
			} 
			else {
				// By default, the version includes login and password-change buttons.
			    btnLogIn = new Button();
			    btnLogIn.Text = "Login";
			    btnLogIn.Click += new EventHandler(VerifyUser);
				tc.Controls.Add(btnLogIn);

				btnChangePWD = new Button();
				btnChangePWD.Text = "Change Password";
				btnChangePWD.Click += new EventHandler(ChangePassword);
				tc.Controls.Add(btnChangePWD);
			}

			tr.Controls.Add(tc);
			table.Controls.Add(tr);

			// Finally, we need a row to display messages.
			if (ViewState["Message"]!=null && ViewState["Message"].ToString()!="") {
				tr = new TableRow();
				tc = new TableCell();
				tc.HorizontalAlign = HorizontalAlign.Center;
				tc.ColumnSpan = 2;
				tc.Text = ViewState["Message"].ToString();
				tr.Controls.Add(tc);
				table.Controls.Add(tr);

				// Blank out the message.
				ViewState["Message"]="";
			}
			
			// Add the table to the control.
			Controls.Add(table);
		}

		// Version 2 functionality follows.
		// Change User Password controls.
		public void ChangePassword(Object sender, EventArgs e) {
			   ViewState["ChangePWD"] = true;
			   // Calling CreateChildControls directly rebuilds the table with the new mode during
			   // the click event; otherwise the swapped fields and buttons would not appear until
			   // the next postback.
			   CreateChildControls();
		}

		public void SavePassword(Object sender, EventArgs e) {
			   ViewState["ChangePWD"] = false;
			   // No new or confirm password is read or compared here; the message is always set.
			   ViewState["Message"] = "Password successfully changed.";
			   CreateChildControls();
		}

		public void CancelPassword(Object sender, EventArgs e) {
			   ViewState["ChangePWD"] = false;
			   CreateChildControls();
		}

		// Verify the user's credentials and raise the matching event.
		public void VerifyUser(Object sender, EventArgs e) {

			// Instantiate a user object.
			_retUser = new User();

			// Dummy values.
			if (_applicationID == "1")
				if (txtUserName.Text == "App1User" && txtPassword.Text=="Password1") {
				   // Set user properties and raise the event.
				   _retUser.UserID = 1;
				   _retUser.UserName = "App1User";
				   _retUser.Email = "App1User@noemail.example";
				   // Events are raised with the button as sender rather than this control, unlike
				   // OnSuccess and OnFailure.
				   if (Success != null)
				      Success(sender, e);
				}
				else {
				   if (Failure != null)
				      Failure(sender, e);
				}
			else if (_applicationID == "2")
				if (txtUserName.Text == "App2User" && txtPassword.Text=="Password2") {
				   _retUser.UserID = 2;
				   _retUser.UserName = "App2User";
				   _retUser.Email = "App2User@noemail.example";
				   if (Success != null)
				      Success(sender, e);
				}
				else {
				   if (Failure != null)
				      Failure(sender, e);
				}
			// An unknown application has no accounts, so its login fails.
			else if (Failure != null)
				Failure(sender, e);
		}

		// Expose and default key properties.
		[
		Bindable(true),
		Category("Appearance"),
		DefaultValue("User ID:")
		]
		public string UserIDLabel {
			get {
				// EnsureChildControls builds the table first so the label exists before it is read
				// or written.
				EnsureChildControls();
				return lblUsername.Text;
			}

			set {
				EnsureChildControls();
				lblUsername.Text = value;
			}
		}

		[
		Bindable(true),
		Category("Appearance"),
		DefaultValue("Password:")
		]
		public string PasswordLabel {
			get {
				EnsureChildControls();
				// The label text is set from ViewState on every rebuild, so a value set here lasts
				// only until the controls are recreated.
				return lblPassword.Text;
			}

			set {
				EnsureChildControls();
				lblPassword.Text = value;
			}
		}

		[
		Bindable(true),
		Category("Appearance"),
		DefaultValue("Login")
		]
		public string ButtonText {
			get {
				EnsureChildControls();
				// In password-change mode btnLogIn is not created; the login button comes back
				// reading "Login", and a value set meanwhile is dropped.
				return btnLogIn != null ? btnLogIn.Text : "Login";
			}

			set {
				EnsureChildControls();
				if (btnLogIn != null)
					btnLogIn.Text = value;
			}
		}

	}
}
