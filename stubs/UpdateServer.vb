' Stand-in for the update server behind SettingsForm's UpdateApiUrl, which can't be had here.
' Usage: mono UpdateServer.exe <port> [version@date ...]
Imports System.Net
Imports System.Text
Imports System.Threading

Public Module UpdateServer
    Sub Main(args As String())
        Start(CInt(args(0)), args.Skip(1).ToArray())
        Console.WriteLine("更新服务替身：http://127.0.0.1:" & args(0) & "/")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Answers every request with the highest of the given releases ("version@date"), or null
    ''' when there are none. Stop the returned listener to end it.
    ''' </summary>
    Public Function Start(port As Integer, releases As String()) As HttpListener
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim t As New Thread(Sub()
                                Try
                                    Do
                                        Dim ctx As HttpListenerContext = listener.GetContext()
                                        Dim body As Byte() = Encoding.UTF8.GetBytes(Answer(releases))
                                        ctx.Response.ContentType = "application/json"
                                        ctx.Response.OutputStream.Write(body, 0, body.Length)
                                        ctx.Response.Close()
                                    Loop
                                Catch
                                    ' 监听已停止
                                End Try
                            End Sub) With {.IsBackground = True}
        t.Start()
        Return listener
    End Function

    Private Function Answer(releases As String()) As String
        If releases.Length = 0 Then Return "{""latest_version"": null}"
        Dim latest As String() = releases.Select(Function(r) (r & "@").Split("@"c)).OrderByDescending(Function(p) New Version(p(0))).First()
        Return "{""latest_version"": {""version_no"": """ & latest(0) & """, ""release_date"": """ & latest(1) & """}}"
    End Function
End Module
