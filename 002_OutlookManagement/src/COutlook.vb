''' <summary>
''' Defines the base class that version-specific Outlook helpers derive from. Each helper implements
''' InitOutlook, TidyOutlook and GetNewMailDetails, and calls the protected OutlookNewMailHandler
''' and QuitHandler to raise NewMail and QuitEvent with itself as sender. Subclasses also share the
''' unread-mail filter, the sort key, the priority strings and DisposeObject, which releases COM
''' objects.
''' </summary>
Public MustInherit Class COutlook

#Region "StructsEnumsDelegates"
    Public Structure MailDetails
        Public m_strFrom As String
        Public m_strSubject As String
        Public m_strPriority As String
    End Structure

    Public Delegate Sub NewMailEventHandler(ByVal sender As Object)
    Public Delegate Sub QuitEventEventHandler(ByVal sender As Object)
#End Region

#Region "Constants"
    ' Constants Outlook MAPI Namespace
    Protected Const MAPI_NS As String = "MAPI"

    'Query filters, etc
    Protected Const NEWMAIL_FILTER As String = "[UnRead]=True"
    Protected Const NEWMAIL_SORTING As String = "ReceivedTime"
    Protected Const HIGH_PRIORITY As String = "high"
    Protected Const NORMAL_PRIORITY As String = "normal"
    Protected Const LOW_PRIORITY As String = "low"
#End Region

#Region "PublicMethods"
    ' To be implemented by derived classes for specific version
    Public MustOverride Sub InitOutlook()
    Public MustOverride Sub TidyOutlook()
    ''' <summary>
    ''' Implementations fill mailDetails through the ByRef argument.
    ''' </summary>
    Public MustOverride Function GetNewMailDetails(ByRef mailDetails As MailDetails) As Boolean
#End Region

#Region "PublicEvents"
    Public Event QuitEvent As QuitEventEventHandler
    Public Event NewMail As NewMailEventHandler
#End Region

#Region "ProtectedMethods"

    ' Handler to be called when outlook signals the arrival of new mail
    Protected Sub OutlookNewMailHandler()
        RaiseEvent NewMail(Me)
    End Sub

    Protected Sub QuitHandler()
        RaiseEvent QuitEvent(Me)
    End Sub

    Protected Sub DisposeObject(ByVal obj As Object)
        Try
            If obj Is Nothing Then Return
            ' ReleaseComObject returns the remaining reference count, so looping until it reaches
            ' zero drops every reference the runtime wrapper holds; any SystemException thrown
            ' meanwhile is caught and ignored.
            While (System.Runtime.InteropServices.Marshal.ReleaseComObject(obj) > 0)
            End While

        Catch sysExp As System.SystemException
        Finally
            obj = Nothing
        End Try
    End Sub
#End Region

#Region "Private&ProtectedMembers"
#End Region

End Class
