Option Strict Off
Option Explicit On 

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Configuration

''' <summary>
''' Base for site pages. Each page's controls are wrapped in one standard frame during OnInit.
''' </summary>
Public Class BasePage
    Inherits Page

#Region " Global Configuration "

    Protected frmPageForm As New HtmlForm()
    Private phPageContent As New PlaceHolder()
    Private phTop As New PlaceHolder()
    Private phBottom As New PlaceHolder()
    Private baseUCHeaderPath As String = ConfigurationSettings.AppSettings("BaseUCHeaderPath")
    Private baseUCFooterPath As String = ConfigurationSettings.AppSettings("BaseUCFooterPath")
    Private baseUCNavigationPath As String = ConfigurationSettings.AppSettings("BaseUCNavigationPath")
    Private baseCSSPath As String = ConfigurationSettings.AppSettings("BaseCSSPath")
    Private baseJSPath As String = ConfigurationSettings.AppSettings("BaseJStPath")
    Private baseMetaData As String = ConfigurationSettings.AppSettings("BaseMetaData")
    Private baseTitle As String = ConfigurationSettings.AppSettings("BaseTitle")

    Private _PageTitle As String
    Public Property PageTitle() As String
        Get
            Return _PageTitle
        End Get
        Set(ByVal Value As String)
            _PageTitle = Value
        End Set
    End Property

    Private _PageMetaData As String
    Public Property PageMetaData() As String
        Get
            Return _PageMetaData
        End Get
        Set(ByVal Value As String)
            _PageMetaData = Value
        End Set
    End Property

    Private _PageStyleSheet As String
    Public Property PageStyleSheet() As String
        Get
            Return _PageStyleSheet
        End Get
        Set(ByVal Value As String)
            _PageStyleSheet = Value
        End Set
    End Property

    Private _PageJavaScript As String
    Public Property PageJavaScript() As String
        Get
            Return _PageJavaScript
        End Get
        Set(ByVal Value As String)
            _PageJavaScript = Value
        End Set
    End Property

    Private _PageBodyAttributes As String
    Public Property PageBodyAttributes() As String
        Get
            Return _PageBodyAttributes
        End Get
        Set(ByVal Value As String)
            _PageBodyAttributes = Value
        End Set
    End Property

#End Region

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

#Region " Global Functions "

    '@ --------------------------------------------------------------------------------------------
    '@ Proc : OnInit
    '@ Desc : This function will suround the whole page with <HTML> tag, add stylesheet, javascript
    '@ --------------------------------------------------------------------------------------------
    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        ' Raises Init first, so Page_Init handlers here and in derived pages run before the frame
        ' is built.
        MyBase.OnInit(e)
        Dim strBuilder As New System.Text.StringBuilder
        strBuilder.Append("<html>")
        strBuilder.Append(ControlChars.Lf)
        strBuilder.Append("<head>")
        strBuilder.Append(ControlChars.Lf)
        strBuilder.Append("<title>")
        ' VB compares Nothing as equal to an empty string, so a title that was never set falls
        ' back to the configured BaseTitle. PageTitle only takes effect if it is set before
        ' this point, for example in a Page_Init handler.
        If PageTitle Is Nothing Or PageTitle = String.Empty Then
            strBuilder.Append(baseTitle)
        Else
            strBuilder.Append(PageTitle)
        End If
        strBuilder.Append("</title>")
        strBuilder.Append(ControlChars.Lf)
        strBuilder.Append("<link rel=""stylesheet"" type=""text/css"" href=""" & baseCSSPath & """></link>")
        strBuilder.Append(ControlChars.Lf)
        strBuilder.Append("<script language=""javascript"" src=""" & baseJSPath & """></script>")
        ' A PageJavaScript that was never set counts as empty, so no second script tag is
        ' written.
        If PageJavaScript <> String.Empty Then
            strBuilder.Append("<script language=""javascript"" src=""" & PageJavaScript & """></script>")
        End If
        strBuilder.Append(ControlChars.Lf)
        strBuilder.Append("</head>")
        strBuilder.Append(ControlChars.Lf)
        strBuilder.Append("<body bgcolor=""#ffffff""  ")
        ' Extra attributes follow the fixed white background inside the same body tag, for
        ' example "onload=""init()""".
        If PageBodyAttributes <> String.Empty Then
            strBuilder.Append(" " & PageBodyAttributes)
        End If
        strBuilder.Append(">")
        strBuilder.Append(ControlChars.Lf)
        strBuilder.Append("<form id=""frmPageForm"" runat=""server"">")
        strBuilder.Append(ControlChars.Lf)
        ' The opening markup goes in at index 0, before every control already on the page, and
        ' the closing markup is appended after them, so the page's own content renders between
        ' the two. Controls added to Page.Controls after this point land after the closing
        ' tags.
        Page.Controls.AddAt(0, phTop)
        Page.Controls.Add(phBottom)
        ' Title, paths and body attributes are written into the markup without HTML encoding,
        ' so each value must already be valid markup for where it lands.
        phTop.Controls.Add(New LiteralControl(strBuilder.ToString()))
        phBottom.Controls.Add(New LiteralControl("</form></body></html>"))
    End Sub

#End Region

End Class
