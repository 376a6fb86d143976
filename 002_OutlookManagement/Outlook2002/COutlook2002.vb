''' <summary>
''' Binds Outlook 2002 (version 10): its object model serves the same calls as Outlook 2003's.
''' </summary>
Public Class COutlook2002
    Inherits Outlook2003.COutlook2003
End Class
