''' <summary>
''' Renders a news block from a value held in the ASP.NET application cache. On load it looks up the
''' entry named by CacheName and, only when that entry is missing, calls UpdateCache with the URL,
''' filter, name and duration properties. It then writes the cached value and the HeadlineDelay
''' number into two placeholders. Each string property falls back to a fixed default while it is
''' Nothing.
''' </summary>
MustInherit Public Class NewsItems
	Inherits System.Web.UI.UserControl

    Protected phArrayContents As System.Web.UI.WebControls.PlaceHolder
	Protected phHeadlineDelay As System.Web.UI.WebControls.PlaceHolder

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Dim strURL As String = Me.URL
		Dim strFilter As String = Me.NewsFilter
		Dim strCache As String = Me.CacheName
		Dim iCacheDuration As Integer = Me.CacheDuration
		' The cache is application-wide, so every control using the same CacheName shares one
		' entry and one fetch.
		If Cache(strCache) Is Nothing Then
			SyriVo.Components.NewsFunctions.UpdateCache(strCache, strURL, strFilter, iCacheDuration)
		End If
		' A LiteralControl emits its text as is, so the cached string goes into the page without
		' HTML encoding.
		phArrayContents.Controls.Add(New System.Web.UI.LiteralControl(CStr(Cache(strCache))))

		Dim litDelay As New System.Web.UI.LiteralControl
		' Without a set value this writes "0", the Integer default.
		litDelay.Text = HeadlineDelay.ToString()
		phHeadlineDelay.Controls.Add(litDelay)
	End Sub

	Private _url As String
	Private _newsFilter As String
	Private _cacheName As String
	Private _cacheDuration As Integer

	Private _headlineDelay As Integer
	Public Property URL() As String
		Get
			' Only Nothing triggers the default; a set empty string is returned unchanged.
			If Not (_url Is Nothing) Then
				Return _url
			End If
			Return "http://p.moreover.com/cgi-local/page?c=XML%20and%20metadata%20news&o=xml"
		End Get
		Set(ByVal Value As String)
			_url = Value
		End Set
	End Property
	Public Property NewsFilter() As String
		Get
			If Not (_newsFilter Is Nothing) Then
				Return _newsFilter
			End If
			Return "XML"
		End Get
		Set(ByVal Value As String)
			_newsFilter = Value
		End Set
	End Property
	Public Property CacheName() As String
		Get
			If Not (_cacheName Is Nothing) Then
				Return _cacheName
			End If
			Return "NewsCache"
		End Get
		Set(ByVal Value As String)
			_cacheName = Value
		End Set
	End Property
	''' <summary>
	''' Left unset, this is 0, and that 0 is what reaches UpdateCache.
	''' </summary>
	Public Property CacheDuration() As Integer
		Get
			Return _cacheDuration
		End Get
		Set(ByVal Value As Integer)
			_cacheDuration = Value
		End Set
	End Property
	Public Property HeadlineDelay() As Integer
		Get
			Return _headlineDelay
		End Get
		Set(ByVal Value As Integer)
			_headlineDelay = Value
		End Set
	End Property
End Class
