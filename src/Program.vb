' Starts the application as a single instance, using a named mutex to detect an earlier process. A
' second launch forwards its file argument to that process over a named pipe and then exits. If no
' instance accepts the pipe, this launch tries to take the mutex itself and continues only if it
' gets it. UI-thread exceptions are shown and the app keeps running, while other unhandled
' exceptions are shown as errors.
Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports System.Threading

Module Program
    Private Const MutexName As String = "Local\SyveRa.SingleInstance"
    Friend Const PipeName As String = "SyveRa.Pipe.1"
    Private _appMutex As Mutex

    <STAThread()>
    Sub Main(ByVal args() As String)
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        ' CatchException sends UI-thread exceptions to ThreadException instead of ending the
        ' process.
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException, AddressOf OnUiException
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf OnFatalException

        Dim createdNew As Boolean
        ' Asks for initial ownership; createdNew is False when another process already created the
        ' mutex, and then ownership is not granted here.
        _appMutex = New Mutex(True, MutexName, createdNew)
        If Not createdNew Then
            If SendToRunning(args) Then
                Return
            Else
                Dim gotMutex As Boolean = False
                Try
                    ' A zero timeout checks once without blocking; an abandoned mutex means its
                    ' owner exited while holding it, and ownership passes to this thread.
                    gotMutex = _appMutex.WaitOne(0)
                Catch ex As AbandonedMutexException
                    gotMutex = True
                End Try
                If Not gotMutex Then
                    Return
                End If
            End If
        End If

        ToolStripManager.Renderer = New DarkRenderer()
        Application.Run(New MainForm(args))
        ' Keeps the mutex referenced until the main form closes, so it cannot be collected while
        ' the app runs.
        GC.KeepAlive(_appMutex)
    End Sub

    Private Function SendToRunning(ByVal args() As String) As Boolean
        Try
            Using client As New NamedPipeClientStream(".", PipeName, PipeDirection.Out)
                ' Waits at most 1500 ms for the running instance; a timeout throws, and the catch
                ' turns that into False.
                client.Connect(1500)
                Using writer As New StreamWriter(client, New UTF8Encoding(False))
                    Dim payload As String = ""
                    ' Only an existing file is forwarded, as an absolute path; otherwise an empty
                    ' payload is sent.
                    If args IsNot Nothing AndAlso args.Length > 0 AndAlso File.Exists(args(0)) Then
                        payload = Path.GetFullPath(args(0))
                    End If
                    writer.Write(payload)
                    writer.Flush()
                End Using
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    Private Sub OnUiException(ByVal sender As Object, ByVal e As ThreadExceptionEventArgs)
        Try
            MessageBox.Show("发生错误，程序将继续运行：" & vbCrLf & e.Exception.Message, "SyveRa", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Catch
        End Try
    End Sub

    Private Sub OnFatalException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        Try
            ' ExceptionObject need not be an Exception, so its ToString text is used as the
            ' fallback.
            Dim ex As Exception = TryCast(e.ExceptionObject, Exception)
            MessageBox.Show("发生严重错误：" & vbCrLf & If(ex IsNot Nothing, ex.Message, e.ExceptionObject.ToString()), "SyveRa", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Catch
        End Try
    End Sub

End Module
