Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions

' 004's site on 005's BasePage, served on port 8080 by ./serve (run-tests starts it, and the feed).
Public Class PageTemplateTests
    Private Const Site As String = "http://localhost:8080/"
    Private Const WebRoot As String = "../../../../../004_PageTemplate/src/"

    Private Shared Function Fetch(ByVal path As String) As HttpWebResponse
        Dim request As HttpWebRequest = CType(WebRequest.Create(Site & path), HttpWebRequest)
        ' Redirects are not followed, so a 302 reaches the test with its Location header, not the
        ' page it points to.
        request.AllowAutoRedirect = False
        ' GetResponse throws a WebException for an error status such as 404 or 500, which fails
        ' the test at this call.
        Return CType(request.GetResponse(), HttpWebResponse)
    End Function

    Private Shared Function Page(ByVal path As String) As String
        ' The response and the reader are both disposed once the body is read.
        Using response As HttpWebResponse = Fetch(path), reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub DefaultPageRendersInsideBasePagesFrame()
        Dim html As String = Page("default.aspx")
        ' The frame is expected with bare LF line breaks, so a page rendered with CRLF would fail
        ' this prefix check.
        Assert.StartsWith("<html>" & vbLf & "<head>" & vbLf & "<title>Page Template</title>", html)
        Assert.Contains("<link rel=""stylesheet"" type=""text/css"" href=""css/site.css""></link>", html)
        Assert.Contains("<script language=""javascript"" src=""js/site.js""></script>", html)
        ' The trailing $ allows nothing after </html>, and [\s\S]* crosses line breaks, so the
        ' alert list must sit inside frmPageForm.
        Assert.Matches("</head>\n<body [^>]*>\n<form id=""frmPageForm""[^>]*>\n[\s\S]*lstKBAlerts[\s\S]*</form></body></html>$", html)
    End Sub

    <Fact>
    Public Sub PageInitHandlersRunBeforeTheFrameIsBuilt()
        ' A new random folder name keeps this page apart from the site's own pages and from
        ' earlier runs.
        Dim folder As String = "init" & Guid.NewGuid().ToString("N")
        Directory.CreateDirectory(WebRoot & folder)
        Try
            ' The page only sets PageTitle in Page_Init; seeing that title in the head shows that
            ' the frame reads it after Init has run.
            File.WriteAllText(WebRoot & folder & "/default.aspx", "<%@ Page Language=""C#"" Inherits=""EGov.Web.BasePage"" %><script runat=""server"">void Page_Init(object sender, EventArgs e) { PageTitle = ""Set in Init""; }</script>")
            Assert.StartsWith("<html>" & vbLf & "<head>" & vbLf & "<title>Set in Init</title>", Page(folder & "/default.aspx"))
        Finally
            ' Deleted in Finally, so a failed assertion does not leave the folder in the web root.
            Directory.Delete(WebRoot & folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub OtherPathsRedirectToTheMainSiteWithTheirLastSegmentAndQuery()
        ' Only the last path segment and the query are kept in the Location header; the folders
        ' before it are dropped.
        Using response As HttpWebResponse = Fetch("news/2004/item.aspx?id=5&page=2")
            Assert.Equal(HttpStatusCode.Found, response.StatusCode)
            Assert.Equal("http://www.mainsite.example/item.aspx?id=5&page=2", response.Headers("Location"))
        End Using
        ' The template's own page is served with a 200 even with a query, so the query alone does
        ' not cause a redirect.
        Using response As HttpWebResponse = Fetch("default.aspx?id=5")
            Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        End Using
    End Sub

    <Fact>
    Public Sub KBAlertzListsTheAlertsAboutXmlSchemaOrXsl()
        Dim html As String = Page("default.aspx")
        Assert.Contains(">XmlDocument.Load fails on a file with a BOM</a>", html)
        Assert.Contains(">Validating against a schema with xs:include</a>", html)
        Assert.Contains(">XSL transform drops the namespace prefix</a>", html)
        ' Alert titles on other topics must be left out of the list.
        Assert.DoesNotContain("Printer driver", html)
        Assert.DoesNotContain("Mouse pointer", html)
    End Sub

    <Fact>
    Public Sub KBAlertzIsHiddenWhenNoAlertMatches()
        Dim folder As String = "nomatch" & Guid.NewGuid().ToString("N")
        Directory.CreateDirectory(WebRoot & folder & "/XML")
        Try
            ' The page holds only the control between square brackets, so anything the control
            ' renders would appear between them.
            File.WriteAllText(WebRoot & folder & "/default.aspx", "<%@ Page Language=""C#"" %><%@ Register TagPrefix=""uc"" TagName=""KBAlertz"" Src=""~/KBAlertz.ascx"" %>[<uc:KBAlertz runat=""server"" />]")
            ' A copy of the site's feed with every Title replaced by "Printer" is written under
            ' the new folder's XML directory, so no title matches.
            File.WriteAllText(WebRoot & folder & "/XML/KBAlertz.xml", Regex.Replace(File.ReadAllText(WebRoot & "XML/KBAlertz.xml"), "<Title>[^<]*</Title>", "<Title>Printer</Title>"))
            ' Only whitespace may lie between the brackets: with no matching alert, the control
            ' renders no markup.
            Assert.Matches("^\[\s*\]$", Page(folder & "/default.aspx"))
        Finally
            Directory.Delete(WebRoot & folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub RecentCodeAdditionsListsTheEntriesWithParagraphTagsStrippedAndCut()
        Dim html As String = Page("default.aspx")
        Assert.Contains(">Reading XML with XmlTextReader</a>: Walks a large document node by node.</p>", html)
        ' Captures the text between the entry's link and </p>; if the entry is missing, the value
        ' is "" and the length check fails.
        Dim description As String = Regex.Match(html, ">Paging a DataGrid</a>: ([^<]*)</p>").Groups(1).Value
        ' A long description must be cut to exactly 255 characters once its paragraph tags are
        ' stripped.
        Assert.Equal(255, description.Length)
        Assert.StartsWith("Shows one page of rows", description)
    End Sub

    <Fact>
    Public Sub NewsItemsWritesTheFeedsMatchingHeadlinesAndTheDelayIntoItsScript()
        Dim html As String = Page("default.aspx")
        ' The array alternates link and headline, so two matching items give four strings, and the
        ' script's index next starts at 0.
        Assert.Contains("var news = [""http://news.example/1"",""XML 1.1 reaches recommendation"",""http://news.example/3"",""New XML editor ships with schema support""], next = 0;", html)
        ' The delay is written in milliseconds: 3000 is three seconds between headlines.
        Assert.Contains("setTimeout(showHeadline, 3000);", html)
    End Sub
End Class
