' Polls every 500 ms on a thread-pool timer for Outlook's main window and binds to Outlook when
' the window appears. Binding reads Outlook's major version through COM, loads the matching helper
' assembly by name, creates its COutlook subclass and initializes it. Progress is reported through
' SignalOutlookState, and the helper's NewMail is forwarded as OutlookState.NewMail. When the
' window disappears or the helper raises QuitEvent, the helper is tidied and released. The shared
' m_bBusy flag keeps these paths from overlapping, and each one stops the timer, does its work,
' then restarts it.
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices
Imports System.Threading

Public NotInheritable Class COutlookManager
    Implements IDisposable

#Region "Enumerations"
    Private Enum EventType
        ExitApp
        AsyncComplete
    End Enum


    Public Enum OutlookState
        Stopped
        Running
        NewMail
        ExceptionDuringInit
        Detected
        DisposeClass
        PausingTimer
        StopTimer
        ExceptionDuringTidy
        ResumingTimer
        ErrorBinding
    End Enum

    ''' <summary>
    ''' GetOutlookTool moves m_nLastStep through these values, so after a failed bind GetLastStep
    ''' shows where it stopped: Unknown_Version, UnableToLoadAssembly or UnableToCreateInstance.
    ''' </summary>
    Public Enum LastStep
        None
        ObtainedVersion
        Found_Version_9
        Found_Version_10
        Found_Version_11
        Unknown_Version
        UnableToLoadAssembly
        Loaded_Version_9
        Loaded_Version_10
        Loaded_Version_11
        UnableToCreateInstance
        LoadedAndCreated
    End Enum
#End Region


#Region "Delegates_Events"
    Public Delegate Sub SignalOutlookStateEventHandler(ByVal sender As Object, ByVal nState As OutlookState)
    Public Event SignalOutlookState As SignalOutlookStateEventHandler
#End Region

#Region "Private&ProtectedMembers"
    Const APP_NAME As String = "Outlook Binding Sample"
    Const USER_DLL As String = "user32.dll"

    ''' <summary>
    ''' Window class name passed to FindWindow; the window title is not matched (Nothing is passed
    ''' for it).
    ''' </summary>
    Const OUTLOOK_WINDOW_NAME As String = "rctrl_renwnd32"
    Const OUTLOOK_APPLICATION As String = "Outlook.Application"
    Const OUTLOOK_VERSION_PARAM As String = "Version"
    Const SEP As String = "."

    ''' <summary>
    ''' Assembly and fully qualified type names loaded by reflection for major version 11; the two
    ''' pairs below serve versions 10 and 9.
    ''' </summary>
    Const OUTLOOK_2003_ASSEMBLY As String = "Outlook2003"
    Const OUTLOOK_2003_TYPE As String = "Outlook2003.COutlook2003"

    Const OUTLOOK_2002_ASSEMBLY As String = "Outlook2002"
    Const OUTLOOK_2002_TYPE As String = "Outlook2002.COutlook2002"

    Const OUTLOOK_2000_ASSEMBLY As String = "Outlook2000"
    Const OUTLOOK_2000_TYPE As String = "Outlook2000.COutlook2000"

    Private m_ot As COutlook = Nothing
    Private m_eventArray(1) As System.Threading.WaitHandle

    Dim m_timer As System.Threading.Timer = Nothing
#End Region

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Polling begins immediately, and the first check runs 500 ms after construction.
    ''' </summary>
    Public Sub New(ByVal exitEvent As ManualResetEvent)
        m_eventArray(0) = Nothing
        m_eventArray(1) = Nothing
        StartTimer()
    End Sub

    ''' <summary>
    ''' Shared by every instance. It is True while a bind, unbind or Dispose is in progress, and
    ''' CheckOutlookStatus and QuitHandler do nothing while it is set. Dispose sets it and does not
    ''' clear it.
    ''' </summary>
    Private Shared m_bBusy As Boolean = False
    Public Sub Dispose() Implements IDisposable.Dispose
        If m_bBusy Then Exit Sub
        m_bBusy = True
        ' The timer is disposed before tidying, so no tick can start a new bind while the helper
        ' is being released.
        If Not m_timer Is Nothing Then
            m_timer.Dispose()
            m_timer = Nothing
        End If
        Try
            If Not m_ot Is Nothing Then
                m_ot.TidyOutlook()
                m_ot = Nothing
            End If
        Catch exp As Exception
        Finally
            ' Forces collection and waits for finalizers, so wrappers that are no longer
            ' referenced are finalized before Dispose returns.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Sub


#Region "InterfaceProperties"

    Public ReadOnly Property GetOutlook() As COutlook
        Get
            Return Me.m_ot
        End Get
    End Property

    Public ReadOnly Property BoundToOutlook() As Boolean
        Get
            Return (m_ot IsNot Nothing)
        End Get
    End Property

    Public ReadOnly Property GetLastStep() As LastStep
        Get
            Return Me.m_nLastStep
        End Get
    End Property
#End Region

#Region "TimerManagement"


    Public m_nLastStep As LastStep = LastStep.None

    Private Sub StartTimer()
        ' The callback is Shared, so the instance is passed as the state object; both the due time
        ' and the period are 500 ms.
        m_timer = New System.Threading.Timer(AddressOf CheckOutlookStatus, Me, 500, 500)
    End Sub

    Private Sub StopTimer()
        If Not m_timer Is Nothing Then
            RaiseEvent SignalOutlookState(Me, OutlookState.StopTimer)
            m_timer.Dispose()
            m_timer = Nothing
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Handles four cases. Window present and unbound: bind. Window absent and bound: unbind. In
    ''' the other two cases the state already matches and nothing happens.
    ''' </summary>
    Public Shared Sub CheckOutlookStatus(ByVal obParent As Object)
        If m_bBusy Then Exit Sub
        ' FindWindow returns 0 when no top-level window of that class exists.
        Dim nOutlookHandle As Integer = FindWindow(OUTLOOK_WINDOW_NAME, Nothing)
        Dim bOutlookWindowDetected As Boolean = (nOutlookHandle <> 0)

        Dim oManager As COutlookManager = DirectCast(obParent, COutlookManager)
        If bOutlookWindowDetected Then
            If Not oManager.BoundToOutlook Then 'and not bound -> bind
                m_bBusy = True
                ' The timer is stopped so that no tick fires during the COM work. It is restarted
                ' whether or not binding succeeded, so a failed bind is retried on the next tick
                ' 500 ms later, as long as the window is still present.
                oManager.StopTimer()
                oManager.BindToOutlook()
                oManager.StartTimer()
                m_bBusy = False
            End If
        Else
            If oManager.BoundToOutlook Then
                m_bBusy = True
                oManager.StopTimer()
                oManager.UnbindFromOutlook()
                ' Waits in a loop for up to 5 seconds for the window to close. If the window is
                ' still found after 5 seconds, the loop ends and polling resumes anyway. Here
                ' m_bBusy is cleared before the timer restarts.
                Dim dtDeadline As DateTime = DateTime.UtcNow.AddSeconds(5)
                While Not (COutlookManager.FindWindow(OUTLOOK_WINDOW_NAME, Nothing) = 0) AndAlso (DateTime.Compare(dtDeadline, DateTime.UtcNow) > 0)
                End While
                m_bBusy = False
                oManager.StartTimer()
            End If
        End If
    End Sub

#Region "OutlookBinding"

    ''' <summary>
    ''' Creates Outlook.Application through COM, reads its Version property by late binding, and
    ''' converts the text before the first dot to an integer; a version of the form "11.n" gives 11.
    ''' It returns 0 when there is no dot or when creation or conversion throws, and GetOutlookTool
    ''' treats 0 as Unknown_Version.
    ''' </summary>
    Public Shared Function GetOutlookVersion() As Integer
        Dim ot As Object = Nothing
        Dim nRetVersion As Integer = 0
        Try
            ot = CreateObject(OUTLOOK_APPLICATION)
            Dim strVersion As String = CStr(ot.GetType().InvokeMember(OUTLOOK_VERSION_PARAM, Reflection.BindingFlags.GetProperty, Nothing, ot, Nothing))
            ot = Nothing
            Dim nSepPos As Integer = strVersion.IndexOf(SEP)
            If nSepPos > -1 Then
                Dim strIntVer As String = strVersion.Substring(0, nSepPos)
                nRetVersion = CInt(strIntVer)
            End If
        Catch exp As Exception
            ot = Nothing
        End Try
        Return nRetVersion
    End Function

    ''' <summary>
    ''' Besides returning the helper, this assigns it to m_ot, which BindToOutlook uses directly.
    ''' </summary>
    Private Function GetOutlookTool() As COutlook
        Dim nOutlookVersion As Integer = GetOutlookVersion()
        m_nLastStep = LastStep.ObtainedVersion

        Dim tp As System.Type
        Dim oObj As Object
        Dim olkAsm As System.Reflection.Assembly
        Try
            Select Case nOutlookVersion
                Case 11
                    m_nLastStep = LastStep.Found_Version_11
                    olkAsm = System.Reflection.Assembly.Load(OUTLOOK_2003_ASSEMBLY)
                    tp = olkAsm.GetType(OUTLOOK_2003_TYPE)
                    m_nLastStep = LastStep.Loaded_Version_11
                Case 10
                    m_nLastStep = LastStep.Found_Version_10
                    olkAsm = System.Reflection.Assembly.Load(OUTLOOK_2002_ASSEMBLY)
                    tp = olkAsm.GetType(OUTLOOK_2002_TYPE)
                    m_nLastStep = LastStep.Loaded_Version_10
                Case 9
                    m_nLastStep = LastStep.Found_Version_9
                    olkAsm = System.Reflection.Assembly.Load(OUTLOOK_2000_ASSEMBLY)
                    tp = olkAsm.GetType(OUTLOOK_2000_TYPE)
                    m_nLastStep = LastStep.Loaded_Version_9
                Case Else
                    m_nLastStep = LastStep.Unknown_Version
                    Return Nothing
            End Select
        Catch exp As Exception
            m_nLastStep = LastStep.UnableToLoadAssembly
            Return Nothing
        End Try

        Try
            ' If GetType found no type, tp is Nothing, so CreateInstance throws and the step is
            ' recorded as UnableToCreateInstance.
            oObj = Activator.CreateInstance(tp)
        Catch exp As Exception
            m_nLastStep = LastStep.UnableToCreateInstance
            Return Nothing
        End Try

        Me.m_ot = DirectCast(oObj, COutlook)
        m_nLastStep = LastStep.LoadedAndCreated
        Return Me.m_ot
    End Function

    Private Function BindToOutlook() As Boolean
        Dim bRet As Boolean = False
        Dim ot As COutlook = Me.GetOutlookTool
        If ot Is Nothing Then
            Signal(OutlookState.ErrorBinding)
            Return bRet
        End If
        ' Detected is signalled only once a helper exists; otherwise ErrorBinding is signalled.
        Signal(OutlookState.Detected)
        Try
            ' Handlers are attached only after InitOutlook succeeds. If it throws, the error is
            ' logged to the event log under APP_NAME, but m_ot stays assigned. BoundToOutlook then
            ' reports True, and no rebind happens while the window remains open.
            Me.m_ot.InitOutlook()
            AddHandler Me.m_ot.NewMail, AddressOf NewMailHandler
            AddHandler Me.m_ot.QuitEvent, AddressOf QuitHandler
            Signal(OutlookState.Running)
            bRet = True
        Catch exp As Exception
            Signal(OutlookState.ExceptionDuringInit)
            EventLog.WriteEntry(APP_NAME, exp.Message, EventLogEntryType.Error)
        End Try
        Return bRet
    End Function

    Private Sub NewMailHandler(ByVal sender As Object)
        Signal(OutlookState.NewMail)
    End Sub

    ''' <summary>
    ''' Raised from the helper's QuitEvent. It runs the same stop, unbind and restart sequence as
    ''' the timer path, and does nothing while m_bBusy is set.
    ''' </summary>
    Private Sub QuitHandler(ByVal sender As Object)
        If Not m_bBusy Then
            m_bBusy = True
            StopTimer()
            UnbindFromOutlook()
            m_bBusy = False
            StartTimer()
        End If
    End Sub

    Private Sub UnbindFromOutlook()
        ' Stopped is signalled before tidying, so listeners hear of the unbind even if TidyOutlook
        ' throws.
        Signal(OutlookState.Stopped)
        Try
            Me.m_ot.TidyOutlook()
        Catch exp As Exception
            Signal(OutlookState.ExceptionDuringTidy)
            EventLog.WriteEntry(APP_NAME, exp.Message, EventLogEntryType.Error)
        Finally
            ' Cleared even when tidying failed, so later ticks do not unbind the same helper again.
            Me.m_ot = Nothing
            ' Collects and waits for finalizers so the released helper's COM wrappers are
            ' finalized before polling resumes.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Sub
#End Region

#Region "NewMailHandling"

    ''' <summary>
    ''' RaiseEvent runs subscribers on the calling thread, which is a thread-pool thread when the
    ''' timer triggers a bind or unbind.
    ''' </summary>
    Private Sub Signal(ByVal nSignal As OutlookState)
        RaiseEvent SignalOutlookState(Me, nSignal)
    End Sub
#End Region


    ''' <summary>
    ''' Win32 FindWindow from user32, which returns the matching top-level window handle as an
    ''' Integer, or 0 when there is no match.
    ''' </summary>
    <DllImport(USER_DLL, EntryPoint:="FindWindow")> _
    Public Shared Function FindWindow(ByVal strClassName As String, ByVal strWindowName As String) As Integer
    End Function

End Class
