Imports System.Net
Imports System.Net.Sockets
Imports StandInServer

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Answers the modal dialogs that the code under test opens: a text box gets the next queued
''' answer, then the dialog is closed with OK. What each dialog said is kept in Seen.
''' </summary>
Friend NotInheritable Class DialogCloser
    Implements IDisposable
    Private ReadOnly _answers As Queue(Of String)
    Private _running As Boolean = True
    Private ReadOnly _watcher As Thread
    Public ReadOnly Seen As New List(Of String)
    Public ReadOnly ShownOnThreads As New List(Of Integer)
    ''' <summary>Runs on the dialog's thread just before each dialog is closed.</summary>
    Public BeforeClose As Action

    Public Sub New(ParamArray answers As String())
        _answers = New Queue(Of String)(answers)
        ' The UI thread must exist before any dialog makes a control on another thread.
        Dim started As Boolean = UiOwner.IsHandleCreated
        _watcher = New Thread(AddressOf Watch) With {.IsBackground = True}
        _watcher.Start()
    End Sub

    Private Sub Watch()
        Dim handled As New HashSet(Of Form)
        While _running
            Thread.Sleep(100)
            Try
                For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal AndAlso f.IsHandleCreated AndAlso f.Visible AndAlso Not handled.Contains(f)).ToList()
                    handled.Add(dialog)
                    dialog.BeginInvoke(New Action(
                        Sub()
                            SyncLock Seen
                                Seen.Add(String.Join(" | ", {dialog.Text}.Concat(dialog.Controls.Cast(Of Control)().Select(Function(c) c.Text))))
                                ShownOnThreads.Add(Thread.CurrentThread.ManagedThreadId)
                            End SyncLock
                            Dim input As TextBox = dialog.Controls.OfType(Of TextBox)().FirstOrDefault()
                            If input IsNot Nothing Then input.Text = If(_answers.Count > 0, _answers.Dequeue(), "")
                            BeforeClose?.Invoke()
                            dialog.DialogResult = DialogResult.OK
                            dialog.Close()
                        End Sub))
                Next
            Catch ex As Exception
            End Try
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _running = False
        _watcher.Join()
    End Sub
End Class

Friend Module TestSupport
    ''' <summary>The test output folder, where the stand-in's data files are copied.</summary>
    Public ReadOnly OutputFolder As String = Path.GetDirectoryName(GetType(DialogCloser).Assembly.Location)

    Public Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    ''' <summary>
    ''' Starts the stand-in server on a free port and points the saved Seedr and portal addresses
    ''' at it, as a user of the tool would in its settings.
    ''' </summary>
    Public Function StartStandIn(Optional tokenLifetimeSeconds As Integer = 3600, Optional subscriberPath As String = Nothing) As Server
        Dim port As Integer = FreePort()
        Dim server As New Server(port, tokenLifetimeSeconds, Nothing, subscriberPath)
        server.Start()
        Dim settings As New SaveSettings()
        settings.GetSet_SeedrUrl = (True, server.BaseUrl)
        settings.GetSet_AllianceIP = (True, $"127.0.0.1:{port}")
        Return server
    End Function

    Private ReadOnly _uiOwner As New Lazy(Of Form)(AddressOf StartUiThread)

    ''' <summary>
    ''' A form on one STA thread with a message loop that lives as long as the test run, as a
    ''' program's main form does. Mono's WindowsFormsSynchronizationContext posts to the first
    ''' thread that made a control, so this thread must come first and stay.
    ''' </summary>
    Public ReadOnly Property UiOwner As Form
        Get
            Return _uiOwner.Value
        End Get
    End Property

    Private Function StartUiThread() As Form
        Dim owner As Form = Nothing
        Dim shown As New ManualResetEventSlim()
        Dim ui As New Thread(Sub()
                                 owner = New Form With {.Text = "Owner", .ShowInTaskbar = False}
                                 AddHandler owner.Shown, Sub() shown.Set()
                                 Application.Run(owner)
                             End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        shown.Wait()
        ' Mono aborts a thread still in its loop at exit, and that abort can crash it.
        AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() owner.Invoke(New Action(AddressOf Application.ExitThread))
        Return owner
    End Function

    ''' <summary>Runs work on the UI thread, as a form's code runs, and waits for its result.</summary>
    Public Function OnMessageLoop(Of T)(work As Func(Of Task(Of T))) As T
        Return CType(UiOwner.Invoke(work), Task(Of T)).GetAwaiter().GetResult()
    End Function
End Module
