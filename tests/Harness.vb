Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Threading

''' <summary>
''' Drives the program's own windows as a user would. Each test body runs on one STA thread that
''' plays the program's UI thread (the windows' default instances belong to it), messages are
''' pumped with DoEvents, and message boxes (forms in OpenForms under Mono) are read and closed.
''' </summary>
Public Module Harness

    Public ReadOnly ProgramFolder As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly DataFile As String = Path.Combine(ProgramFolder, "IxbeBexDATA.sdf")

    ''' <summary>
    ''' A fresh data file beside the program, the settings at their defaults, and the sample
    ''' company file open in the QuickBooks stand-in.
    ''' </summary>
    Public Sub FreshState()
        File.Copy(Path.Combine(ProgramFolder, "IxbeBexDATA.pristine"), DataFile, True)
        With TelvoTra.My.MySettings.Default
            .QBConOK = False
            .QBAppName = "Unspecified"
            .QBRelease = "Unspecified"
            .QBImplementation = 0
            .QBVersionIndex = 5
            .QBTick = 0
            .Save()
        End With
        Environment.SetEnvironmentVariable("QBFC_COMPANY_FILE", Path.Combine(ProgramFolder, "Company.xml"))
    End Sub

    ''' <summary>
    ''' Runs body on the UI thread from a fresh state, then closes every window it left open.
    ''' </summary>
    Public Sub OnUi(body As Action)
        FreshState()
        Dim failure As ExceptionDispatchInfo = Nothing
        Dim done As New ManualResetEventSlim()
        Work.Add(Sub()
                     ' A message box nobody answers would hang the test: it is closed after a few
                     ' seconds and the test fails with its text.
                     Dim unexpected As New List(Of String)
                     Dim guard As New System.Windows.Forms.Timer With {.Interval = 5000}
                     AddHandler guard.Tick, Sub() unexpected.AddRange(CloseMessages())
                     guard.Start()
                     Try
                         body()
                         If unexpected.Count > 0 Then Throw New Exception("Unexpected message: " & String.Join(" | ", unexpected))
                     Catch ex As Exception
                         If unexpected.Count > 0 AndAlso Not ex.Message.StartsWith("Unexpected message") Then ex = New Exception("Unexpected message: " & String.Join(" | ", unexpected), ex)
                         failure = ExceptionDispatchInfo.Capture(ex)
                     Finally
                         guard.Dispose()
                         For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList()
                             frm.Dispose()
                         Next
                         done.Set()
                     End Try
                 End Sub)
        done.Wait()
        If failure IsNot Nothing Then failure.Throw()
    End Sub

    ''' <summary>
    ''' The one UI thread of the whole run: under Mono a BackgroundWorker reports its end only to
    ''' the first UI thread of a process, as the program's own single UI thread expects.
    ''' </summary>
    Private ReadOnly Work As Concurrent.BlockingCollection(Of Action) = StartUiThread()

    Private Function StartUiThread() As Concurrent.BlockingCollection(Of Action)
        Dim queue As New Concurrent.BlockingCollection(Of Action)
        Dim ui As New Thread(Sub()
                                 For Each item As Action In queue.GetConsumingEnumerable()
                                     item()
                                 Next
                             End Sub) With {.IsBackground = True}
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        Return queue
    End Function

    ''' <summary>
    ''' Pumps messages until the condition holds; False when it never does within the time.
    ''' </summary>
    Public Function WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 60) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        Do
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(10)
        Loop While Date.Now < deadline
        Return False
    End Function

    ''' <summary>
    ''' A click on a link label, as its LinkClicked event gives it.
    ''' </summary>
    Public Sub ClickLink(link As LinkLabel)
        Dim raise = GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance)
        raise.Invoke(link, New Object() {New LinkLabelLinkClickedEventArgs(link.Links(0))})
    End Sub

    Public Function OpenForm(name As String) As Form
        Return Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.Name = name AndAlso f.Visible)
    End Function

    ''' <summary>
    ''' Closes the message boxes open now; returns each as "caption: text".
    ''' </summary>
    Private Function CloseMessages() As List(Of String)
        Dim textField As FieldInfo = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic).GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim closed As New List(Of String)
        For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList()
            If frm.GetType().Name = "MessageBoxForm" AndAlso frm.Visible Then
                closed.Add(frm.Text & ": " & CStr(textField.GetValue(frm)))
                frm.Close()
            End If
        Next
        Return closed
    End Function

    ''' <summary>
    ''' Runs body while a timer answers every message box with its default button; returns the
    ''' messages shown, each as "caption: text".
    ''' </summary>
    Public Function Answering(body As Action) As List(Of String)
        Dim shown As New List(Of String)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub() shown.AddRange(CloseMessages())
        timer.Start()
        Try
            body()
            WaitFor(Function() False, 1)
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return shown
    End Function

End Module

''' <summary>
''' The program as a user runs it: its start (My.Application, main form Reg_EULA) on the test's UI
''' thread, with steps played once its first window is up, and queries on its data file.
''' </summary>
Public Module Program

    ''' <summary>
    ''' Runs the program's start; steps run inside its message loop, and Run returns once the last
    ''' window has closed (or the program is made to exit after the time).
    ''' </summary>
    Public Sub RunProgram(steps As Action, Optional seconds As Integer = 60)
        Dim failure As ExceptionDispatchInfo = Nothing
        Dim ended As Boolean = False
        Dim starter As New System.Windows.Forms.Timer With {.Interval = 100}
        AddHandler starter.Tick, Sub()
                                     starter.Stop()
                                     Try
                                         steps()
                                     Catch ex As Exception
                                         failure = ExceptionDispatchInfo.Capture(ex)
                                         For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                             frm.Close()
                                         Next
                                     End Try
                                 End Sub
        starter.Start()
        Dim watchdog As New Thread(Sub()
                                       Thread.Sleep(seconds * 1000)
                                       If Not ended Then Application.Exit()
                                   End Sub) With {.IsBackground = True}
        watchdog.Start()
        Dim app As New TelvoTra.My.MyApplication()
        app.Run(New String() {})
        ended = True
        starter.Dispose()
        If failure IsNot Nothing Then failure.Throw()
    End Sub

    ''' <summary>
    ''' Start shown with the settings a passed connection test leaves.
    ''' </summary>
    Public Function ConnectedStart() As TelvoTra.Start
        With TelvoTra.My.MySettings.Default
            .QBConOK = True
            .QBAppName = "Test link"
            .QBRelease = "US"
            .QBImplementation = 7
            .QBVersionIndex = 5
        End With
        Return ShownStart()
    End Function

    Public Function ShownStart() As TelvoTra.Start
        Dim start = TelvoTra.My.MyProject.Forms.Start
        start.Show()
        Assert.True(WaitFor(Function() start.Visible))
        Return start
    End Function

    ''' <summary>
    ''' A connection to the program's data file, through its own data access.
    ''' </summary>
    Public Function DataConnection() As System.Data.SqlServerCe.SqlCeConnection
        Return New System.Data.SqlServerCe.SqlCeConnection("DataSource = |DataDirectory|\IxbeBexDATA.sdf; password = x")
    End Function

    ''' <summary>
    ''' One value from the program's data file.
    ''' </summary>
    Public Function Scalar(sql As String) As Object
        Using conn = DataConnection()
            conn.Open()
            Dim cmd As New System.Data.SqlServerCe.SqlCeCommand With {.Connection = conn, .CommandText = sql}
            Return cmd.ExecuteScalar()
        End Using
    End Function

End Module
