MustInherit Public Class RecentCodeAdditions
	Inherits System.Web.UI.UserControl

    Protected WithEvents lstArticles As System.Web.UI.WebControls.Repeater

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
        Dim doc As DataSet = New DataSet()
        ' The relative path resolves against the requesting page's folder. A missing or malformed
        ' file throws, because nothing here catches it.
        doc.ReadXml(Server.MapPath("XML/CodeSections.xml"))
		' Only the first table is bound. Nested elements that ReadXml turns into further tables
		' are ignored.
		lstArticles.DataSource = doc.Tables(0).DefaultView()
		lstArticles.DataBind()
    End Sub

	''' <summary>
	''' Removes only these exact lowercase tags, then cuts to 255 characters, which can split a tag
	''' or entity. For example, 300 characters become the first 255. Nothing passed in throws.
	''' </summary>
	Public Function StripCharacters(ByVal desc As String) As String
		desc = desc.Replace("<p>", "")
		desc = desc.Replace("</p>", "")
		desc = desc.Replace("<p align=""justify"">", "")

		If desc.Length > 255 Then
			Return (desc.Substring(0, 255))
		Else
			Return desc
		End If
    End Function
End Class
