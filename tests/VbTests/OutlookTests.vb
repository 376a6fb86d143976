Imports System.Collections.Concurrent
Imports System.Threading
Imports OutlookManagement

' 002's manager on the Outlook stand-in. One manager serves every test, since its busy flag is
' Shared and Dispose leaves it set; each test leaves Outlook quit and the manager unbound.
Public Class OutlookTests
    ''' <summary>
    ''' Holds every state the manager signals, in order; WaitFor takes them from here, and any state
    ''' a test leaves untaken is seen by the next test.
    ''' </summary>
    Private Shared ReadOnly states As New BlockingCollection(Of COutlookManager.OutlookState)
    ''' <summary>
    ''' Built once for the whole class, so every test shares this manager, its handler and the
    ''' states queue.
    ''' </summary>
    Private Shared ReadOnly manager As COutlookManager = StartManager()

    Private Shared Function StartManager() As COutlookManager
        ' Deletes the /tmp/outlook tree and its contents before the manager is built, so the run
        ' does not start on what an earlier run left there.
        If IO.Directory.Exists("/tmp/outlook") Then IO.Directory.Delete("/tmp/outlook", True)
        Dim started As New COutlookManager(New ManualResetEvent(False))
        AddHandler started.SignalOutlookState, Sub(sender, state) states.Add(state)
        Return started
    End Function

    Private Shared Sub Outlook(ByVal ParamArray arguments As String())
        ' Each argument is put in double quotes, so a value with a space, such as a full sender
        ' name, reaches the script as one argument.
        Dim command As Process = Process.Start("bash", "../../../../../stubs/Outlook/outlook """ & String.Join(""" """, arguments) & """")
        command.WaitForExit()
    End Sub

    ' Waits up to ten seconds for the manager to signal the state, skipping the others.
    Private Shared Sub WaitFor(ByVal expected As COutlookManager.OutlookState)
        Dim state As COutlookManager.OutlookState
        Do
            ' TryTake gives up after 10000 ms with nothing queued, and the assertion fails; states
            ' other than the expected one are taken and dropped, so the ten seconds count per
            ' state taken.
            Assert.True(states.TryTake(state, 10000), "no " & expected.ToString() & " signalled")
        Loop Until state = expected
    End Sub

    Private Shared Sub QuitOutlook()
        Outlook("quit")
        WaitFor(COutlookManager.OutlookState.Stopped)
        ' Stopped is signalled before the helper is let go.
        Dim deadline As DateTime = DateTime.UtcNow.AddSeconds(10)
        ' Polls every 50 ms for at most ten seconds, so a manager still bound at the deadline
        ' fails the assertion below.
        While manager.BoundToOutlook AndAlso DateTime.UtcNow < deadline
            Thread.Sleep(50)
        End While
        Assert.False(manager.BoundToOutlook)
    End Sub

    <Theory>
    <InlineData("11", "Outlook2003.COutlook2003")>
    <InlineData("10", "Outlook2002.COutlook2002")>
    <InlineData("9", "Outlook2000.COutlook2000")>
    Public Sub BindsTheVersionsHelperWhenOutlookStartsAndUnbindsWhenItQuits(ByVal version As String, ByVal helper As String)
        Outlook("start", version)
        ' Detected must be awaited before Running, because WaitFor drops every state it skips:
        ' waiting for Running first would discard Detected.
        WaitFor(COutlookManager.OutlookState.Detected)
        WaitFor(COutlookManager.OutlookState.Running)
        Assert.Equal(COutlookManager.LastStep.LoadedAndCreated, manager.GetLastStep)
        ' The full type name ties each version to its class; for example, "10" must bind
        ' Outlook2002.COutlook2002.
        Assert.Equal(helper, manager.GetOutlook.GetType().FullName)
        QuitOutlook()
    End Sub

    <Fact>
    Public Sub NewMailIsSignalledAndItsDetailsAreThoseOfTheNewestUnreadMail()
        Outlook("start")
        WaitFor(COutlookManager.OutlookState.Running)
        Dim mail As New COutlook.MailDetails
        ' Checked before any mail is sent: with no unread mail in the Inbox, the call gives False.
        Assert.False(manager.GetOutlook.GetNewMailDetails(mail))
        Outlook("mail", "Ann Lee", "Agenda", "low")
        WaitFor(COutlookManager.OutlookState.NewMail)
        Outlook("mail", "Bob Ray", "Server down", "high")
        WaitFor(COutlookManager.OutlookState.NewMail)
        ' Of the two mails, the second is the newest unread one, so its sender and subject are
        ' expected, with its high importance mapped to "high".
        Assert.True(manager.GetOutlook.GetNewMailDetails(mail))
        Assert.Equal("Bob Ray|Server down|high", mail.m_strFrom & "|" & mail.m_strSubject & "|" & mail.m_strPriority)
        QuitOutlook()
    End Sub

    <Fact>
    Public Sub AnUnknownVersionIsAnErrorBinding()
        Outlook("start", "12")
        WaitFor(COutlookManager.OutlookState.ErrorBinding)
        Assert.Equal(COutlookManager.LastStep.Unknown_Version, manager.GetLastStep)
        ' An unknown version leaves no helper bound, and the last step records why.
        Assert.False(manager.BoundToOutlook)
        Outlook("quit")
    End Sub
End Class
