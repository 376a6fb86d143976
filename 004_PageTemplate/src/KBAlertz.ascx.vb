MustInherit Public Class KBAlertz
	Inherits System.Web.UI.UserControl

    Protected WithEvents lstKBAlerts As System.Web.UI.WebControls.DataList

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Dim doc As DataSet = New DataSet()

		' Any failure is swallowed, including a missing file, no table or no Title column, and the
		' list is left unbound.
		Try
			' ReadSchema applies the file's inline schema to build the table columns.
			doc.ReadXml(Server.MapPath("XML/KBAlertz.xml"), XmlReadMode.ReadSchema)
			Dim view As DataView = doc.Tables(0).DefaultView
			' DataSet comparisons are case-insensitive by default, so "Xml" or "SCHEMA" also
			' match.
			view.RowFilter = "Title LIKE '%XML%' OR Title LIKE '%schema%' OR Title LIKE '%XSL%'"
			' Hidden rather than rendered empty when nothing matches.
			If view.Count = 0 Then
				lstKBAlerts.Visible = False
			Else
				lstKBAlerts.DataSource = view
				lstKBAlerts.DataBind()
			End If
		Catch
		End Try

	End Sub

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
End Class
