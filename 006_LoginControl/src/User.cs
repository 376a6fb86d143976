namespace SampleUser {
	/// <summary>
	/// The user that LoginForm fills in on a successful login.
	/// </summary>
	public class User {
		public int UserID;
		public string UserName;
		public string Email;
	}
}
