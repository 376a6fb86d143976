''' <summary>
''' Binds Outlook 2000 (version 9): its object model serves the same calls as Outlook 2003's.
''' </summary>
Public Class COutlook2000
    Inherits Outlook2003.COutlook2003
End Class
