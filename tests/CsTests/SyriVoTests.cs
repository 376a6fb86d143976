/*
 * Fetches pages of the running site and checks text in the returned HTML. One test writes a
 * temporary page into the site's source folder to place NewsItems controls with chosen feeds, and
 * one opens the DBFunctions connection directly.
 */
using System;
using System.IO;
using System.Text.RegularExpressions;
using SyriVo.Components;
using Xunit;

// 008's start page, served on port 8082 by ./serve, and its data connection on the SQL Server stand-in.
public class SyriVoTests
{
	const string Site = "http://localhost:8082/";

	[Fact]
	public void KbalertzListsTheAlertsAboutXmlSchemaOrXsl()
	{
		var html = Web.Get(Site + "default.aspx");
		Assert.Contains(">XSLT sort ignores the lang attribute</a>", html);
		Assert.DoesNotContain("XPath query", html);
		Assert.DoesNotContain("Setup hangs", html);
	}

	[Fact]
	public void RecentCodeAdditionsListsTheEntriesWithParagraphTagsStrippedAndCut()
	{
		var html = Web.Get(Site + "default.aspx");
		Assert.Contains(">Caching a remote feed</a>: Keeps a fetched feed in the cache for a set number of minutes.</p>", html);
		var description = Regex.Match(html, ">Binding a Repeater to XML</a>: ([^<]*)</p>").Groups[1].Value;
		// The description cut is checked by length: exactly 255 characters remain between the link
		// and the closing paragraph tag.
		Assert.Equal(255, description.Length);
		Assert.StartsWith("Reads a small XML file", description);
	}

	[Fact]
	public void NewsItemsWritesTheFeedsMatchingHeadlinesAndTheDelayIntoItsScript()
	{
		var html = Web.Get(Site + "default.aspx");
		Assert.Contains("var news = [\"http://news.example/1\",\"XML 1.1 reaches recommendation\",\"http://news.example/3\",\"New XML editor ships with schema support\"], next = 0;", html);
		Assert.Contains("setTimeout(showHeadline, 3000);", html);
	}

	[Fact]
	public void NewsItemsFetchesEachCacheAndRendersNoHeadlinesWhenTheFeedIsUnreachable()
	{
		// A unique page name also makes the cache names unique, so no cached feed from an earlier
		// run is reused.
		var page = "unreachable" + Guid.NewGuid().ToString("N") + ".aspx";
		// This feed's URL is expected to fail, so its control must render an empty list rather
		// than throw.
		var controls = "<uc:NewsItems runat=\"server\" URL=\"http://localhost:9/news.xml\" CacheName=\"" + page + "\" CacheDuration=\"1\" HeadlineDelay=\"3000\" />";
		// Three fetches in one request: each must release its connection for the next.
		for (int i = 1; i <= 3; i++)
			controls += "<uc:NewsItems runat=\"server\" URL=\"http://localhost:8095/news.xml\" CacheName=\"" + page + i + "\" CacheDuration=\"1\" HeadlineDelay=\"3000\" />";
		File.WriteAllText("../../../../../008_SyriVo/src/" + page, "<%@ Page Language=\"C#\" %><%@ Register TagPrefix=\"uc\" TagName=\"NewsItems\" Src=\"Web/NewsItems.ascx\" %>" + controls);
		try
		{
			var html = Web.Get(Site + page);
			Assert.Contains("var news = [], next = 0;", html);
			// One match per working control: all three fetches succeed only if each one released
			// its connection.
			Assert.Equal(3, Regex.Matches(html, "var news = \\[\"http://news.example/1\"").Count);
		}
		finally
		{
			File.Delete("../../../../../008_SyriVo/src/" + page);
		}
	}

	[Fact]
	public void GetDataConnectionConnectsToTheSyriVoDatabase()
	{
		using (var connection = DBFunctions.GetDataConnection())
		{
			connection.Open();
			using (var command = connection.CreateCommand())
			{
				command.CommandText = "select current_database()";
				Assert.Equal("syrivo", command.ExecuteScalar());
			}
		}
	}
}
