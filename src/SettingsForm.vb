' This form edits viewer settings, registers the program in the Windows "Open with" list for PDF
' files under the current user's registry, and checks online for a newer release. The constructor
' stores the starting values in properties. On close with OK, the control values are copied back
' so the caller can read the result from those same properties. The association buttons call
' SetAssoc and EnsureAppRegistration, notify the shell, then refresh the status from
' IsAssocChecked; if a normal write fails, the user is offered an elevated reg.exe repair. When
' the form is shown, a background thread fetches version JSON and marshals the result back to the
' UI thread with BeginInvoke.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Win32

Friend Class SettingsForm

    <System.Runtime.InteropServices.DllImport("shell32.dll", EntryPoint:="SHChangeNotify")>
    Private Shared Sub SHChangeNotify(wEventId As Integer, uFlags As Integer, dwItem1 As IntPtr, dwItem2 As IntPtr)
    End Sub

    Private Const ProgId As String = "SyveRa.Document"
    Private Const AppTitle As String = "SyveRa PDF查看器"
    ' 远端在线更新接口（供下方异步检测使用）
    Private Const UpdateApiUrl As String = "https://support.example/api/check.php?id=32&key=YOUR_API_KEY"
    ' 注册为"可处理/默认处理"的文件扩展名
    Private Shared ReadOnly AssocExts As String() = {"pdf"}

    Public Property RenderCap As Single
    Public Property DefaultZoom As String        ' "fit" / "actual"
    Public Property AutoStart As Boolean

    ''' <summary>
    ''' The values are stored before InitializeComponent runs, and they stay unchanged unless the
    ''' form later closes with OK.
    ''' </summary>
    Public Sub New(cap As Single, zoom As String, auto As Boolean, closeMode As Integer, uiSize As Integer)
        Me.RenderCap = cap
        Me.DefaultZoom = zoom
        Me.AutoStart = auto
        Me.CloseMode = closeMode
        Me.UiSize = uiSize
        InitializeComponent()
    End Sub

    Public Property CloseMode As Integer

    Public Property UiSize As Integer

    Private Sub UpdateCapLabel()
        ' The label shows the trackbar's integer value with an "x" suffix, e.g. a value of 3 shows
        ' "3x".
        _lblCap.Text = _trk.Value.ToString() & "x"
    End Sub

    Private Sub SettingsForm_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' Setting DialogResult closes a modal form; because the result is Cancel, FormClosing then
        ' skips copying any edits.
        If e.KeyCode = Keys.Escape Then Me.DialogResult = DialogResult.Cancel
    End Sub

    Private Sub SettingsForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Only an OK result writes back, so Escape, Cancel or the close box keep the constructor
        ' values. Zoom index 1 maps to "actual" and any other index, including -1, maps to "fit".
        ' Both combo indexes are clamped to 0..2, so -1 becomes 0.
        If DialogResult = DialogResult.OK Then
            RenderCap = _trk.Value
            DefaultZoom = If(_cboZoom.SelectedIndex = 1, "actual", "fit")
            AutoStart = _chkAuto.Checked
            CloseMode = Math.Max(0, Math.Min(2, _cboClose.SelectedIndex))
            UiSize = Math.Max(0, Math.Min(2, _cboUi.SelectedIndex))
        End If
    End Sub

    ' ================== 文件关联 ==================
    Private Sub AddAssoc_Click(sender As Object, e As EventArgs)
        ' 先进入"打开方式"(merged-open-dialog.dll)：注册表键 + SupportedTypes，
        EnsureAppRegistration()
        ' SetAssoc returns False when the ProgId, Applications or FileExts write fails; a failure
        ' in the Software\Classes OpenWithProgids write is ignored.
        Dim ok As Boolean = SetAssoc("pdf", True)
        NotifyShellAssoc()
        RefreshAssocStatus()
        If Not ok Then
            If MessageBox.Show(Me, "PDF 关联的注册表键被其他软件以高权限锁定，普通写入被拒。" & vbCrLf & "是否以管理员权限修复？（会弹出 UAC 确认框）", "文件关联", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                RepairAssocElevated()
                RefreshAssocStatus()
            End If
        End If
    End Sub

    Private Sub RemoveAssoc_Click(sender As Object, e As EventArgs)
        SetAssoc("pdf", False)
        NotifyShellAssoc()
        RefreshAssocStatus()
    End Sub

    Private Sub RefreshAssocStatus()
        ' The add and remove buttons are kept mutually exclusive, based on the registry state read
        ' back after each change.
        Dim [on] As Boolean = IsAssocChecked("pdf")
        _assocStatus.Text = "当前状态：" & If([on], "已关联 PDF", "未关联 PDF")
        _btnAddAssoc.Enabled = Not [on] : _btnRemoveAssoc.Enabled = [on]
    End Sub

    ' PDF 是单文件类型：UserChoice 被 Chrome 等独占时没有可编辑键，
    ' 所以仅通过 OpenWithProgids（Software\Classes 与 Explorer\FileExts 两个分支）把本程序
    ' 加入"打开方式"菜单，不接管默认打开。判定以 FileExts 分支为准。
    Private Shared Function IsAssocChecked(ext As String) As Boolean
        ' If the FileExts branch lists the ProgId, the result is True at once; otherwise the
        ' Software\Classes branch decides. Any registry exception yields False.
        Try
            ' 优先看 FileExts 的 OpenWithProgids
            Using k = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\." & ext & "\OpenWithProgids")
                If k IsNot Nothing Then
                    If Array.IndexOf(k.GetValueNames(), ProgId) >= 0 Then Return True
                End If
            End Using
            ' 退而求其次：Software\Classes 的 OpenWithProgids
            Using k = Registry.CurrentUser.OpenSubKey("Software\Classes\." & ext & "\OpenWithProgids")
                ' A missing key means the value is not present, so the result is False.
                Return k IsNot Nothing AndAlso Array.IndexOf(k.GetValueNames(), ProgId) >= 0
            End Using
        Catch
            Return False
        End Try
    End Function

    ' PDF 是单文件类型（Chrome 等独占 UserChoice）：PDF 不走 UserChoice、不动系统默认；
    ' 这里只注册 ProgId（图标与打开命令）。
    Private Shared Function EnsureProgId() As Boolean
        Try
            Dim exe = Application.ExecutablePath
            ' CreateSubKey opens the key or creates it. The open command quotes both the exe path
            ' and %1, so paths containing spaces arrive as single arguments.
            Using k = Registry.CurrentUser.CreateSubKey("Software\Classes\" & ProgId)
                k.SetValue("", AppTitle)
                k.SetValue("FriendlyTypeName", AppTitle)
                Using d = k.CreateSubKey("DefaultIcon") : d.SetValue("", exe & ",0") : End Using
                Using c = k.CreateSubKey("shell\open\command") : c.SetValue("", """" & exe & """ ""%1""") : End Using
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    ' 单文件类型（PDF）：独占 UserChoice 下不碰，只把本程序注册到"打开方式"(OpenWithProgids)，
    ' 并用 Applications 键登记，使对话框把本程序列出供打开方式发现。
    '每个写入步骤独立容错：即便 HKCR 对等键被管理员权限锁定，HKCU\Software\Classes\.ext\OpenWithProgids 也总能被添加。
    Private Shared Function SetAssoc(ext As String, [on] As Boolean) As Boolean
        ' allOk starts True and is cleared by any step that counts toward the result; SetAssoc
        ' keeps going after a failed step.
        Dim allOk As Boolean = True
        Dim exe = Application.ExecutablePath

        ' ① 确保本程序的可执行文件登记（供打开方式 / Applications 发现）；①② 仅在添加时登记
        If [on] AndAlso Not EnsureProgId() Then allOk = False

        ' ② Applications\SyveRa.exe（HKCU\Software\Classes\Applications 优先级高于 HKCR)
        If [on] Then
            Try
                Using app = Registry.CurrentUser.CreateSubKey("Software\Classes\Applications\SyveRa.exe")
                    app.SetValue("FriendlyAppName", AppTitle)
                    ' The SupportedTypes list is built from AssocExts with leading dots, e.g.
                    ' {"pdf"} becomes {".pdf"}, and is stored as a multi-string value.
                    Dim arr As String() = AssocExts.Select(Function(e) "." & e).ToArray()
                    app.SetValue("SupportedTypes", arr, RegistryValueKind.MultiString)
                    Using dd = app.CreateSubKey("DefaultIcon")
                        dd.SetValue("", exe & ",0")
                    End Using
                    Using c = app.CreateSubKey("shell\open\command")
                        c.SetValue("", """" & exe & """ ""%1""")
                    End Using
                End Using
            Catch
                allOk = False
            End Try
        End If

        ' ③ .pdf 的打开方式（HKCU\Software\Classes 优先级高于 HKCR)
        Try
            ' On removal, CreateSubKey still creates an empty key if none exists. The value is
            ' deleted only when it is present.
            Using k = Registry.CurrentUser.CreateSubKey("Software\Classes\." & ext & "\OpenWithProgids")
                If [on] Then
                    k.SetValue(ProgId, "")
                ElseIf k.GetValue(ProgId) IsNot Nothing Then
                    k.DeleteValue(ProgId, False)
                End If
            End Using
        Catch
            ' 管理员权限锁：不影响主流程
        End Try

        ' ④ Explorer\FileExts 下的打开方式
        Try
            ' Unlike the step above, a failure here makes the result False, which is what leads
            ' AddAssoc_Click to offer the elevated repair.
            Using k = Registry.CurrentUser.CreateSubKey("Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\." & ext & "\OpenWithProgids")
                If [on] Then
                    k.SetValue(ProgId, "")
                ElseIf k.GetValue(ProgId) IsNot Nothing Then
                    k.DeleteValue(ProgId, False)
                End If
            End Using
        Catch
            allOk = False
        End Try

        Return allOk
    End Function

    Private Shared Sub NotifyShellAssoc()
        ' Any failure of the native call is swallowed, so the refresh notification is best-effort.
        Try : SHChangeNotify(134217728, 0, IntPtr.Zero, IntPtr.Zero) : Catch : End Try
    End Sub

    ' 仅通过"打开方式"(merged-open-dialog.dll)登记本程序：确保 ProgId（可执行文件与命令行），
    ' 再用 Capabilities 声明对各扩展的"可处理"类型；不动系统默认打开方式、不接管任何类型。
    Private Shared Sub EnsureAppRegistration()
        ' FileAssociations entries are written only when ProgId registration succeeded, so they
        ' never name a ProgId whose write failed.
        Dim progidOk As Boolean = EnsureProgId()
        Try
            ' Capabilities：把 .pdf 登记为"可处理"
            Using app = Registry.CurrentUser.CreateSubKey("Software\SyveRa\Capabilities")
                app.SetValue("ApplicationName", AppTitle)
                app.SetValue("ApplicationDescription", "轻量 PDF 查看器：打开速度优先，支持缩放、旋转、翻页、全屏等")
                Using fa = app.CreateSubKey("FileAssociations")
                    If progidOk Then
                        For Each e In AssocExts
                            fa.SetValue("." & e, ProgId)
                        Next
                    End If
                End Using
            End Using
            ' 登记到 Windows 的"已注册应用"列表，系统据此发现 Capabilities
            Using regApps = Registry.CurrentUser.CreateSubKey("Software\RegisteredApplications")
                ' The value is a key path relative to HKCU, pointing at the Capabilities key
                ' written just above.
                regApps.SetValue("SyveRa", "Software\SyveRa\Capabilities")
            End Using
        Catch
            ' 注册表配置失败不影响主流程
        End Try
    End Sub


    ' shell 提权：powershell -NoProfile 执行 reg.exe 添加 PDF 关联，避免常规方式命中权限写不掉的问题。
    Private Shared Sub RepairAssocElevated()
        Dim ext As String = "pdf"
        ' These two commands repeat only the two OpenWithProgids writes of SetAssoc. /f overwrites
        ' without prompting, and /d "" stores empty data like SetValue(ProgId, "").
        Dim cmds As New List(Of String) From {
            "reg add ""HKCU\Software\Classes\." & ext & "\OpenWithProgids"" /v SyveRa.Document /t REG_SZ /d """" /f",
            "reg add ""HKCU\Software\Microsoft\Windows\CurrentVersion\Explorer\FileExts\." & ext & "\OpenWithProgids"" /v SyveRa.Document /t REG_SZ /d """" /f"
        }
        Try
            ' 提权进程可能以另一账户运行，所以按 SID 写入当前用户的配置单元，而非 HKCU
            Dim hive As String = "HKU\" & System.Security.Principal.WindowsIdentity.GetCurrent().User.Value & "\"
            ' The runas verb needs UseShellExecute set to True. Both commands are joined with "; "
            ' into one PowerShell command line.
            Dim ps As New ProcessStartInfo("powershell.exe") With {
                .Arguments = "-NoProfile -Command " & String.Join("; ", cmds).Replace("HKCU\", hive),
                .Verb = "runas",
                .UseShellExecute = True,
                .WindowStyle = ProcessWindowStyle.Hidden
            }
            ' Wait for the elevated commands, so the shell is notified after they have run.
            Diagnostics.Process.Start(ps).WaitForExit()
            ' This runs only after the elevated process has exited; a cancelled UAC prompt throws
            ' before reaching it.
            NotifyShellAssoc()
        Catch
            ' UAC 被取消或失败，不影响主流程
        End Try
    End Sub

    ' ================== 在线更新检测（左下角状态着色链接） ==================
    ' 显示窗口后立刻发起异步请求，不阻塞；已有新版时点击跳转下载页
    Private Sub SettingsForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The thread is marked background so a slow request cannot keep the process alive. The
        ' handle and disposal checks happen before posting, and disposal is checked again inside
        ' the posted delegate because the form may close in between.
        Dim t As New Thread(Sub()
                                Dim result = FetchLatestVersion()
                                If Not Me.IsDisposed AndAlso Me.IsHandleCreated Then
                                    Me.BeginInvoke(Sub()
                                                       If Not Me.IsDisposed Then ApplyVersionResult(result)
                                                   End Sub)
                                End If
                            End Sub)
        t.IsBackground = True
        t.Start()
    End Sub

    Private Sub ApplyVersionResult(r As LatestVersionInfo)
        ' There are three outcomes: a request failure gives an orange help link; no release, or a
        ' version that is not newer, gives a blue sponsor link; a newer release gives a red
        ' download link showing the padded version.
        If Not r.Success Then
            SetVerLink("连接失败 点击帮助", Color.DarkOrange, "https://support.example/")
            Return
        End If
        If Not r.HasRelease OrElse Not IsNewerVersion(r.VersionNo, Application.ProductVersion) Then
            SetVerLink("暂无更新 点击赞助", Color.RoyalBlue, "https://www.example/sponsor/")
            Return
        End If
        SetVerLink("有新版本 " & NormalizeVersion(r.VersionNo) & " 点击下载", Color.Red, "https://download.example/")
    End Sub

    Private Sub SetVerLink(text As String, color As Color, url As String)
        _verLink.Text = text
        _verLink.LinkColor = color
        ' The link area spans the whole text, so the entire label is clickable.
        _verLink.LinkArea = New LinkArea(0, text.Length)
        ' Tag carries the URL for OpenUrl. The help button is placed 8 px after the link, which
        ' starts at 16: a width of 150 gives 174. It is capped 8 px left of OK, e.g. OK at 200
        ' with an 80-wide button caps it at 112.
        _verLink.Tag = url
        ' 链接文字与帮助按钮用 8 像素间距分开，帮助按钮不越过确定按钮左侧 8 像素
        _btnHelp.Left = Math.Min(16 + _verLink.PreferredWidth + 8, _btnOk.Left - _btnHelp.Width - 8)
    End Sub

    Private Shared Sub OpenUrl(urlObj As Object)
        ' The parameter is typed Object so a control's Tag can be passed directly; a non-string or
        ' empty value does nothing. Shell execution opens the URL with the default handler, and
        ' errors are ignored.
        Dim url As String = TryCast(urlObj, String)
        If String.IsNullOrEmpty(url) Then Return
        Try
            Diagnostics.Process.Start(New ProcessStartInfo(url) With {.UseShellExecute = True})
        Catch
        End Try
    End Sub

    ' 读远端版本信息：只取最新一段 latest_version（version_no / release_date），任一失败则 Success=False
    Private Shared Function FetchLatestVersion() As LatestVersionInfo
        Dim r As New LatestVersionInfo()
        Try
            ' The configured URL wins unless it is Nothing. Connect and read each time out after
            ' 5000 ms.
            Dim req = DirectCast(WebRequest.Create(If(AppConfig.UpdateApiUrl, UpdateApiUrl)), HttpWebRequest)
            req.Method = "GET" : req.Timeout = 5000 : req.ReadWriteTimeout = 5000 : req.UserAgent = "SyveRa"
            Using resp = req.GetResponse()
                Using sr As New StreamReader(resp.GetResponseStream(), Encoding.UTF8)
                    Dim json = sr.ReadToEnd()
                    ' 优先读同一 JSON 内平铺的 latest_version
                    r.VersionNo = ExtractJsonString(json, "version_no")
                    r.ReleaseDate = ExtractJsonString(json, "release_date")
                    If r.VersionNo IsNot Nothing Then
                        r.HasRelease = True
                    Else
                        ' 回退：latest_version 只能是 null 或对象，明确区分后再取一次最新记录
                        Dim lv As Match = Regex.Match(json, """latest_version""\s*:\s*(null|\{)")
                        If lv.Success AndAlso lv.Groups(1).Value <> "null" Then
                            ' The substring starts at the matched key, so the following
                            ' extractions only see text from latest_version onward.
                            Dim latestJson As String = json.Substring(lv.Index)
                            r.VersionNo = ExtractJsonString(latestJson, "version_no")
                            r.ReleaseDate = ExtractJsonString(latestJson, "release_date")
                            r.HasRelease = Not String.IsNullOrEmpty(r.VersionNo)
                        Else
                            r.HasRelease = False
                        End If
                    End If
                    ' Success means the request and parsing finished without an exception, even
                    ' when no release was found.
                    r.Success = True
                End Using
            End Using
        Catch
            r.Success = False
        End Try
        Return r
    End Function

    ' 提取 "key": "value" 形式的 JSON 字符串值（兼容 value:null）
    Private Shared Function ExtractJsonString(json As String, key As String) As String
        ' The value must be a quoted string with no embedded quote. For "version_no": null the
        ' pattern fails and Nothing is returned.
        Dim m As Match = Regex.Match(json, """" & key & """\s*:\s*""([^""]*)""")
        Return If(m.Success, m.Groups(1).Value, Nothing)
    End Function

    ' 版本比较。remote 是接口返回的最新发布号，current 是本机 ProductVersion。
    ' 按较长的段数逐段比，缺少的段按 0 计，避免 4 段 vs 3 段因末尾多一段 .0 被判为不同。
    Private Shared Function IsNewerVersion(remote As String, current As String) As Boolean
        Try
            Dim r = remote.Split("."c) : Dim c = current.Split("."c)
            For i As Integer = 0 To Math.Max(r.Length, c.Length) - 1
                Dim rn As Integer = If(i < r.Length, Integer.Parse(r(i)), 0)
                Dim cn As Integer = If(i < c.Length, Integer.Parse(c(i)), 0)
                If rn <> cn Then Return rn > cn
            Next
        Catch
        End Try
        Return False
    End Function

    ' 把三段版本号补齐为四段（1.3.0 → 1.3.0.0），仅供显示，不影响比较与更新逻辑
    Private Shared Function NormalizeVersion(v As String) As String
        If String.IsNullOrWhiteSpace(v) Then Return v
        Dim parts = v.Split("."c)
        If parts.Length >= 4 Then Return v
        Dim r = v
        For i As Integer = parts.Length To 3
            r &= ".0"
        Next
        Return r
    End Function

    Private Class LatestVersionInfo
        ''' <summary>
        ''' Success reports that the request completed; HasRelease is True only when a non-empty
        ''' version number was found.
        ''' </summary>
        Public Success As Boolean
        Public HasRelease As Boolean
        Public VersionNo As String
        Public ReleaseDate As String
    End Class
End Class
