/*
 * Fetches a remote XML news feed and keeps the articles whose headline_text contains the filter
 * text. It flattens them into one string of quoted url and headline values, which UpdateCache
 * stores in the ASP.NET cache under a given name. Any error while fetching or parsing yields an
 * empty string, and that empty string is cached the same way.
 */
using System.Net;
using System.IO;
using System.Xml;
using System.Web;
using System.Web.Caching;
using System;

namespace SyriVo.Components
{
	public class NewsFunctions
	{
		public NewsFunctions()
		{
		}

		private static string GetRemoteXML(string url, string filter)
		{
			WebRequest webReq = null;
			WebResponse webResp = null;
			XmlTextReader newsReader = null;
			string output = String.Empty;
			string xPath = "//article[contains(headline_text,'" + filter + "')]";

			try
			{
				webReq = WebRequest.Create(url);
				webResp = webReq.GetResponse();

				newsReader = new XmlTextReader(webResp.GetResponseStream());
				XmlDocument xDoc = new XmlDocument();
				xDoc.Load(newsReader);

				XmlNodeList newsNodes = xDoc.SelectNodes(xPath);
				int count = newsNodes.Count;

				for (int x=0; x<count; x++)
				{
					output = output + "\"" +newsNodes[x].SelectSingleNode("url").InnerText+
						"\",\""+newsNodes[x].SelectSingleNode("headline_text").InnerText+"\"";

					// The comma is left off after the last article, so two articles give
					// "u1","h1","u2","h2".
					if (x != (count - 1) )
						output += ",";
				}
			}
			catch
			{
				output = String.Empty;
			}
			finally
			{
				// An open response keeps its connection, and after two the next request waits.
				if (newsReader != null)
					newsReader.Close();
				if (webResp != null)
					webResp.Close();
			}

			return output;
		}

		public static void UpdateCache(string cacheName, string url, string filter, int duration)
		{
			HttpContext context = HttpContext.Current;
			string newsData = NewsFunctions.GetRemoteXML(url, filter);
			// The entry expires an absolute `duration` minutes from now, and TimeSpan.Zero turns
			// off sliding expiry.
			context.Cache.Insert(cacheName, newsData, null, DateTime.Now.AddMinutes(duration), TimeSpan.Zero);
		}
	}
}
