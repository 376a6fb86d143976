Public Class [Global]
	Inherits System.Web.HttpApplication

    Private components As System.ComponentModel.IContainer

    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.  Do not modify it
    'using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

	Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
		' Fires when the application is started
	End Sub

	Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
		' Fires when the session is started
	End Sub

	Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request
        Dim strPath As String = Request.Path
        ' Case-insensitive substring test, so any path containing "default.aspx" anywhere is
        ' served here and every other path is redirected.
        If strPath.ToLower.IndexOf("default.aspx") = -1 Then
            ' Request.Path always starts with "/", so lastSlash is at least 0 and only the last
            ' segment is kept. For example, "/a/b/item.aspx" becomes "/item.aspx".
            Dim lastSlash As Integer = strPath.LastIndexOf("/")
            ' "?" is appended even when the query string is empty. Redirect ends the current
            ' response.
            Response.Redirect("http://www.mainsite.example" & strPath.Substring(lastSlash) & "?" & Request.QueryString.ToString())
        End If

	End Sub

	Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
		' Fires upon attempting to authenticate the use
	End Sub

	Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
		' Fires when an error occurs
	End Sub

	Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
		' Fires when the session ends
	End Sub

	Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
		' Fires when the application ends
	End Sub

End Class
