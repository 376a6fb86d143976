namespace SyriVo.UserControls
{
	using System;
	using System.Data;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;

	public abstract class RecentCodeAdditions : System.Web.UI.UserControl
	{
		protected System.Web.UI.WebControls.Repeater lstArticles;

		private void Page_Load(object sender, System.EventArgs e)
		{
			DataSet dSet = new DataSet();
			// Without an error handler, a missing or malformed file fails the page load.
			dSet.ReadXml( Server.MapPath("XML/CodeSections.xml") );
			lstArticles.DataSource = dSet.Tables[0].DefaultView;

			lstArticles.DataBind();
		}

		/// <summary>
		/// Removes paragraph tags and caps the result at 255 characters, e.g. a 300-character
		/// description keeps its first 255.
		/// </summary>
		public string StripCharacters(string desc)
		{
			desc = desc.Replace("<p>", "");
			desc = desc.Replace("</p>", "");
			// The plain "<p>" replacement does not match this tag, so it needs its own.
			desc = desc.Replace("<p align=\"justify\">", "");

			if (desc.Length > 255)
				return desc.Substring(0,255);
			else
				return desc;
		}

		protected override void OnInit(EventArgs e)
		{
			//
			// CODEGEN: This call is required by the ASP.NET Web Form Designer.
			//
			InitializeComponent();
			base.OnInit(e);
		}
		
		/// <summary>
		///		Required method for Designer support - do not modify
		///		the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
		}
	}
}
