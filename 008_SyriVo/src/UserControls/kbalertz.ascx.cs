namespace SyriVo.UserControls
{
	using System;
	using System.Data;
	using System.Web;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;

	public abstract class kbalertz : System.Web.UI.UserControl
	{
		protected System.Web.UI.WebControls.DataList lstKBAlerts;

		/// <summary>
		/// Any error reading or filtering the file leaves the list unbound and shows nothing.
		/// </summary>
		private void Page_Load(object sender, System.EventArgs e)
		{
			DataSet dSet = new DataSet();
			try
			{
				dSet.ReadXml( Server.MapPath("XML/KBAlertz.xml"), XmlReadMode.ReadSchema );
				DataView dView = dSet.Tables[0].DefaultView;
				// Keeps rows whose Title contains XML, schema or XSL; the list is hidden when none
				// match.
				dView.RowFilter = "Title LIKE '%XML%' OR Title LIKE '%schema%' OR Title LIKE '%XSL%'";
				if(dView.Count == 0)
					lstKBAlerts.Visible = false;
				else
				{
					lstKBAlerts.DataSource = dView;
					lstKBAlerts.DataBind();
				}
			}
			catch
			{
			}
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
