/*
 * A user control that writes cached news data and a headline-delay number into two placeholders.
 * On Load it looks up the cache entry named by CacheName. If that entry is missing, it fills it
 * through NewsFunctions.UpdateCache using URL, NewsFilter and CacheDuration, and then emits the
 * cached text as is. Load is only wired up inside Page_Init, which the constructor attaches to
 * Init.
 */
namespace SyriVo.Web
{
	using System;
	using System.Web;
	using System.Web.UI;
	using System.Web.UI.WebControls;
	using System.Web.UI.HtmlControls;
	using SyriVo.Components;

	public abstract class NewsItems : System.Web.UI.UserControl
	{
		protected System.Web.UI.WebControls.PlaceHolder phArrayContents;
		protected System.Web.UI.WebControls.PlaceHolder phHeadlineDelay;

		public NewsItems()
		{
			this.Init += new System.EventHandler(this.Page_Init);
		}

		private string _url;
		/// <summary>
		/// When no value is set, or null is assigned, the getter returns a fixed default, so the
		/// fetch never receives a null.
		/// </summary>
		public string URL
		{
			get
			{
				if (_url != null)
					return _url;
				else
					return "http://p.moreover.com/cgi-local/page?c=XML%20and%20metadata%20news&o=xml";
			}
			set
			{
				_url = value;
			}
		}

		private string _newsFilter;
		public string NewsFilter
		{
			get
			{
				if (_newsFilter != null)
					return _newsFilter;
				else
					return "XML";
			}
			set
			{
				_newsFilter = value;
			}
		}

		private string _cacheName;
		public string CacheName
		{
			get
			{
				if (_cacheName != null)
					return _cacheName;
				else
					return "NewsCache";
			}
			set
			{
				_cacheName = value;
			}
		}

		private int _cacheDuration;
		/// <summary>
		/// This defaults to 0 minutes, so the cache entry expires as soon as it is stored and later
		/// loads fetch the feed again.
		/// </summary>
		public int CacheDuration
		{
			get
			{
				return _cacheDuration;
			}
			set
			{
				_cacheDuration = value;
			}
		}

		private int _headlineDelay;
		public int HeadlineDelay
		{
			get
			{
				return _headlineDelay;
			}
			set
			{
				_headlineDelay = value;
			}
		}

		private void Page_Load(object sender, System.EventArgs e)
		{
			string cacheName = this.CacheName;
			string url = this.URL;
			string filter = this.NewsFilter;
			int duration = this.CacheDuration;
			if (Cache[cacheName] == null)
				NewsFunctions.UpdateCache(cacheName, url, filter, duration);
			// The cached value is already a comma-separated list of quoted strings, so it is added
			// as raw literal text.
			phArrayContents.Controls.Add(new LiteralControl((string)Cache[cacheName]));

			LiteralControl lcHeadlineDelay = new LiteralControl();
			// This defaults to 0 and is written as plain digits.
			lcHeadlineDelay.Text = this.HeadlineDelay.ToString();
			phHeadlineDelay.Controls.Add(lcHeadlineDelay);
		}

		private void Page_Init(object sender, System.EventArgs e)
		{
			InitializeComponent();
		}
		private void InitializeComponent()
		{    
			this.Load += new System.EventHandler(this.Page_Load);
		}
	}
}
