''' <summary>
''' Binds Outlook 2003 (version 11) through its object model, created the way COutlookManager reads
''' its version. The helpers of the older versions build on this one.
''' </summary>
Public Class COutlook2003
    Inherits OutlookManagement.COutlook

    Private m_app As Outlook.Application
    Private m_ns As Outlook.NameSpace

    Public Overrides Sub InitOutlook()
        m_app = CType(CreateObject("Outlook.Application"), Outlook.Application)
        m_ns = m_app.GetNamespace(MAPI_NS)
        AddHandler m_app.NewMail, AddressOf OutlookNewMailHandler
        AddHandler m_app.Quit, AddressOf QuitHandler
    End Sub

    Public Overrides Sub TidyOutlook()
        RemoveHandler m_app.NewMail, AddressOf OutlookNewMailHandler
        RemoveHandler m_app.Quit, AddressOf QuitHandler
        DisposeObject(m_ns)
        DisposeObject(m_app)
        m_ns = Nothing
        m_app = Nothing
    End Sub

    ''' <summary>
    ''' Fills in the newest unread mail of the Inbox; False when none is unread.
    ''' </summary>
    Public Overrides Function GetNewMailDetails(ByRef mailDetails As MailDetails) As Boolean
        Dim inbox As Outlook.MAPIFolder = m_ns.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox)
        Dim unread As Outlook.Items = inbox.Items.Restrict(NEWMAIL_FILTER)
        unread.Sort(NEWMAIL_SORTING, True)
        If unread.Count = 0 Then Return False
        Dim mail As Outlook.MailItem = CType(unread.Item(1), Outlook.MailItem)
        mailDetails.m_strFrom = mail.SenderName
        mailDetails.m_strSubject = mail.Subject
        Select Case mail.Importance
            Case Outlook.OlImportance.olImportanceHigh
                mailDetails.m_strPriority = HIGH_PRIORITY
            Case Outlook.OlImportance.olImportanceLow
                mailDetails.m_strPriority = LOW_PRIORITY
            Case Else
                mailDetails.m_strPriority = NORMAL_PRIORITY
        End Select
        DisposeObject(mail)
        DisposeObject(unread)
        DisposeObject(inbox)
        Return True
    End Function
End Class
