using System.Collections.Specialized;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;

// Fetches pages of the sites that run-tests serves, and posts a form back as a browser does.
static class Web
{
	public static string Get(string url)
	{
		using (var client = new WebClient())
			return client.DownloadString(url);
	}

	// Posts the page's hidden fields back with the given fields, as clicking a submit button does.
	public static string Post(string url, string page, params string[] fields)
	{
		var form = new NameValueCollection();
		foreach (Match hidden in Regex.Matches(page, "<input type=\"hidden\" name=\"([^\"]*)\" id=\"[^\"]*\" value=\"([^\"]*)\""))
			form[hidden.Groups[1].Value] = hidden.Groups[2].Value;
		for (int i = 0; i < fields.Length; i += 2)
			form[fields[i]] = fields[i + 1];
		using (var client = new WebClient())
			return Encoding.UTF8.GetString(client.UploadValues(url, form));
	}
}
