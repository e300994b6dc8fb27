Imports System.Drawing.Printing
Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32

Friend Class MainForm

    ''' <summary>
    ''' Each key here matches a Case in RunCommand. The tests look toolbar items up by these same
    ''' names, for example "gear" and "open".
    ''' </summary>
    Private Const ToolKeys As String = "open=打开 | first=首页 prev=上一页 # next=下一页 last=末页 | fit=适应窗口 actual=实际大小 rotccw=逆时针旋转 rotcw=顺时针旋转 | full=全屏 grid=页面网格 | folder=打开所在文件夹 copy=复制文件 copyto=复制到… print=打印 delete=删除 rename=重命名 info=文件信息 | keys=快捷键 gear=设置"
    ''' <summary>
    ''' Tab separates a key from its action, with one shortcut per line. The keys command shows this
    ''' text as it stands.
    ''' </summary>
    Private Const KeysHelp As String = "Ctrl+O" & vbTab & "打开文件" & vbCrLf & "Home" & vbTab & "首页" & vbCrLf & "PageUp / ←" & vbTab & "上一页" & vbCrLf & "PageDown / →" & vbTab & "下一页" & vbCrLf & "End" & vbTab & "末页" & vbCrLf &
        "F11" & vbTab & "全屏 / 退出全屏" & vbCrLf & "Esc" & vbTab & "退出全屏、返回页面" & vbCrLf & "Ctrl+滚轮" & vbTab & "缩放" & vbCrLf & "Enter" & vbTab & "打开网格中选中的页"
    Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"
    ''' <summary>
    ''' Indexed by AppConfig.UiSize, in step with IconSizes. Index 0 is the biggest window
    ''' (1000×700) and index 2 the smallest (500×360).
    ''' </summary>
    Private Shared ReadOnly WindowSizes As Size() = {New Size(1000, 700), New Size(707, 509), New Size(500, 360)}
    ''' <summary>
    ''' Toolbar glyph edge in pixels for each UiSize. ApplyUiSize makes the bar 12 pixels taller
    ''' than the glyph.
    ''' </summary>
    Private Shared ReadOnly IconSizes As Integer() = {32, 24, 20}
    ' 管道消息交给最新的主窗口
    Private Shared _receiver As MainForm

    Private ReadOnly _args As String()
    ''' <summary>
    ''' Native document handle. IntPtr.Zero means no document, which makes ShowPage return early and
    ''' RunCommand refuse most commands.
    ''' </summary>
    Private _doc As IntPtr = IntPtr.Zero
    Private _file As String
    ''' <summary>
    ''' _page is zero-based. _rot counts clockwise quarter turns from 0 to 3 and is passed straight
    ''' to Pdfium.Render.
    ''' </summary>
    Private _count, _page, _rot As Integer
    ''' <summary>
    ''' Zoom is relative to actual size at _dpi. While _fit is set, ShowPage overwrites it from the
    ''' view size on every render.
    ''' </summary>
    Private _zoom As Single = 1.0F
    Private _fit As Boolean = True
    ''' <summary>
    ''' Replaced at Load by the form's horizontal DPI. It turns points (1/72 inch) into screen
    ''' pixels.
    ''' </summary>
    Private _dpi As Single = 96.0F
    Private _full As Boolean
    ''' <summary>
    ''' Saved on entering full screen and put back on leaving it.
    ''' </summary>
    Private _normalBounds As Rectangle
    ''' <summary>
    ''' Set only when the first argument is /tray. The first SetVisibleCore call clears it again.
    ''' </summary>
    Private _startHidden As Boolean

    Public Sub New(args As String())
        ' Config is loaded before the form is built, so ApplyUiSize and the first render see the
        ' saved values.
        AppConfig.Load()
        _args = args
        ' The comparison ignores case. A /tray argument is not an existing file, so Load does not
        ' try to open it.
        _startHidden = args.Length > 0 AndAlso args(0).ToLowerInvariant() = "/tray"
        InitializeComponent()
        ApplyUiSize()
        ' One background listener serves the whole process and does not keep it alive after the
        ' last form closes.
        If _receiver Is Nothing Then
            Dim t As New Thread(AddressOf Listen) With {.IsBackground = True}
            t.Start()
        End If
        _receiver = Me
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' DPI is read once, at load; until then the 96 default is used.
        Using g As Graphics = CreateGraphics() : _dpi = g.DpiX : End Using
        ' Mono lays out an overflowing toolbar only once it is shown.
        _bar.PerformLayout()
        ' A first argument that is not an existing file is ignored.
        If _args.Length > 0 AndAlso File.Exists(_args(0)) Then OpenFile(_args(0))
    End Sub

    ''' <summary>
    ''' With /tray the first show only creates the handle, so the pipe can reach the hidden window.
    ''' </summary>
    Protected Overrides Sub SetVisibleCore(value As Boolean)
        If _startHidden Then
            ' Forcing value to False turns the first Show into handle creation only. Later calls
            ' pass through unchanged because the flag is now cleared.
            _startHidden = False : value = False
            If Not IsHandleCreated Then CreateHandle()
            ' Makes a program started with /tray appear in the notification area while the form
            ' stays hidden.
            _tray.Visible = True
        End If
        MyBase.SetVisibleCore(value)
    End Sub

    ' ================== 文档与显示 ==================
    ''' <summary>
    ''' A file PDFium cannot open throws before the current document is closed.
    ''' </summary>
    Friend Sub OpenFile(path As String, Optional page As Integer = 0)
        ' The old handle is released only after the new one exists. Swapping these two lines would
        ' lose the current document and page whenever a file fails to open.
        Dim doc As IntPtr = Pdfium.Open(path)
        CloseDoc()
        _doc = doc : _file = path
        _count = Pdfium.FPDF_GetPageCount(doc)
        ' A page past the end falls back to the last page. For example, page 5 in a 3-page file
        ' shows index 2.
        _page = Math.Min(page, _count - 1)
        ' Every open resets rotation and zoom. Fit is on unless the default-zoom setting is
        ' "actual".
        _fit = AppConfig.DefaultZoom <> "actual" : _zoom = 1.0F : _rot = 0
        Me.Text = IO.Path.GetFileName(path) & " - SyveRa"
        ShowPage()
    End Sub

    Private Sub CloseDoc()
        ' Leaves the grid and clears its items before the handle is freed.
        ShowGrid(False)
        If _doc <> IntPtr.Zero Then Pdfium.FPDF_CloseDocument(_doc)
        ' All document state is reset, so commands gated on _doc see no file.
        _doc = IntPtr.Zero : _file = Nothing : _count = 0 : _page = 0
        ' SetImage disposes the last rendered bitmap.
        SetImage(Nothing)
        _pic.Size = Size.Empty
        _lblPage.Text = "0 / 0"
        Me.Text = "SyveRa"
    End Sub

    ' 页面尺寸（磅），按视图旋转
    Private Function PageSize(index As Integer) As SizeF
        Dim w, h As Double
        ' PDFium reports the page width and height in points.
        Pdfium.FPDF_GetPageSizeByIndex(_doc, index, w, h)
        ' Odd quarter turns swap width and height, so callers lay out the rotated page. For
        ' example, 300×400 at _rot 1 gives 400×300.
        Return If(_rot Mod 2 = 1, New SizeF(h, w), New SizeF(w, h))
    End Function

    ''' <summary>
    ''' Zoom 1 is actual size at the screen's DPI. The bitmap is rendered at the shown size but no
    ''' finer than RenderCap times actual size; the PictureBox stretches it beyond that.
    ''' </summary>
    Private Sub ShowPage()
        If _doc = IntPtr.Zero OrElse _grid.Visible Then Return
        Dim s As SizeF = PageSize(_page)
        ' Converts points to pixels. A 300-point width at 96 DPI is 400 pixels.
        Dim w As Single = s.Width * _dpi / 72, h As Single = s.Height * _dpi / 72
        ' Fit takes the smaller ratio so the whole page shows. For example, a 400×533 page in a
        ' 600×400 view gives min(1.5, 0.75) = 0.75.
        If _fit Then _zoom = Math.Min(_view.Width / w, _view.Height / h)
        ' The render scale is capped, but the box uses the full zoom. With a cap of 1 and zoom 2,
        ' a 400×533 page is rendered at 400×533 and stretched to 800×1066.
        Dim r As Single = Math.Min(_zoom, AppConfig.RenderCap)
        SetImage(Pdfium.Render(_doc, _page, CInt(w * r), CInt(h * r), _rot))
        _pic.Size = New Size(Int(w * _zoom), Int(h * _zoom))
        _lblPage.Text = (_page + 1) & " / " & _count
        ' Runs after the resize so centring uses the new picture size.
        CenterPage()
    End Sub

    Private Sub SetImage(bmp As Bitmap)
        ' The old image is detached before it is disposed, so the PictureBox never holds a
        ' disposed bitmap.
        Dim old As Image = _pic.Image
        _pic.Image = bmp
        If old IsNot Nothing Then old.Dispose()
    End Sub

    Private Sub CenterPage()
        ' Centres the page when it is smaller than the view and pins it to the edge when larger.
        ' AutoScrollPosition is negative once scrolled, so adding it keeps the position in
        ' scrolled coordinates. For example, a 600-wide page in an 800-wide unscrolled view sits
        ' at x = 100.
        _pic.Location = New Point(Math.Max(0, (_view.ClientSize.Width - _pic.Width) \ 2) + _view.AutoScrollPosition.X,
                                  Math.Max(0, (_view.ClientSize.Height - _pic.Height) \ 2) + _view.AutoScrollPosition.Y)
    End Sub

    Private Sub GoPage(index As Integer)
        ' Clamped to 0 through _count - 1. So prev on the first page, or next on the last, just
        ' redraws the same page.
        _page = Math.Max(0, Math.Min(_count - 1, index))
        ShowPage()
    End Sub

    Private Sub View_MouseWheel(sender As Object, e As MouseEventArgs)
        ' Only the wheel with Ctrl alone zooms; any other modifier fails the equality check.
        If ModifierKeys <> Keys.Control OrElse _doc = IntPtr.Zero Then Return
        _fit = False
        ' Each notch multiplies or divides by 1.25, clamped to 0.1 through 8. From 1.0, two
        ' notches up give 1.5625.
        _zoom = Math.Max(0.1F, Math.Min(8.0F, If(e.Delta > 0, _zoom * 1.25F, _zoom / 1.25F)))
        ShowPage()
        Dim he As HandledMouseEventArgs = TryCast(e, HandledMouseEventArgs)
        ' Marking the wheel event handled keeps the view from also scrolling.
        If he IsNot Nothing Then he.Handled = True
    End Sub

    ' 全屏时鼠标到达顶边显示工具栏，离开工具栏（LeaveEx）再隐藏
    Friend Sub View_MouseMove(sender As Object, e As MouseEventArgs)
        ' The cursor position is read directly rather than from e, so the handler also works when
        ' e is Nothing. Only the top 4 pixels of the form count as the top edge.
        If _full AndAlso PointToClient(Cursor.Position).Y < 4 Then _bar.Visible = True
    End Sub

    Private Sub SetFull(full As Boolean)
        _full = full
        _bar.Visible = Not full
        If full Then
            ' Bounds are saved before the border is removed, so leaving full screen restores the
            ' windowed size and position.
            _normalBounds = Bounds
            FormBorderStyle = FormBorderStyle.None
            ' Covers the whole screen the form is on.
            Bounds = Screen.FromControl(Me).Bounds
        Else
            FormBorderStyle = FormBorderStyle.Sizable
            Bounds = _normalBounds
        End If
    End Sub

    Private Sub ShowGrid(show As Boolean)
        ' The grid and the page view are shown in turn, never both at once.
        _grid.Visible = show
        _view.Visible = Not show
        _grid.Items.Clear()
        If Not show Then
            ' Redraws the current page, because ShowPage skips rendering while the grid is
            ' visible.
            ShowPage()
            Return
        End If
        ' Every thumbnail cell takes page 1's shape, scaled so its longer side is 160 pixels. For
        ' example, a 300×400-point page gives 120×160 cells.
        Dim s As SizeF = PageSize(0)
        Dim k As Single = 160 / Math.Max(s.Width, s.Height)
        _grid.LargeImageList.Images.Clear()
        _grid.LargeImageList.ImageSize = New Size(CInt(s.Width * k), CInt(s.Height * k))
        For i As Integer = 0 To _count - 1
            ' Each time the grid opens, every page is rendered again, one render per page.
            _grid.LargeImageList.Images.Add(Pdfium.Render(_doc, i, _grid.LargeImageList.ImageSize.Width, _grid.LargeImageList.ImageSize.Height, _rot))
            _grid.Items.Add((i + 1).ToString(), i)
        Next
        ' Focus lets the arrow keys and Enter act on the thumbnails.
        _grid.Focus()
    End Sub

    Private Sub ApplyUiSize()
        ' AppConfig.UiSize must be 0, 1 or 2 to index IconSizes and WindowSizes.
        Dim s As Integer = IconSizes(AppConfig.UiSize)
        _bar.ImageScalingSize = New Size(s, s)
        _bar.Height = s + 12
        For Each item As ToolStripItem In _bar.Items
            ' Only buttons get new icons, looked up by item name.
            If TypeOf item Is ToolStripButton Then item.Image = IconFactory.GetIcon(item.Name, s)
        Next
        ' The window size is left alone in full screen, so leaving full screen still restores
        ' _normalBounds.
        If Not _full Then Me.Size = WindowSizes(AppConfig.UiSize)
    End Sub

    ' ================== 命令与快捷键 ==================
    Friend Sub RunCommand(key As String)
        ' 没有打开文件时，只有这几个命令可用
        If _doc = IntPtr.Zero AndAlso Array.IndexOf({"open", "full", "keys", "gear"}, key) < 0 Then Return
        Select Case key
            Case "open"
                Using d As New OpenFileDialog() With {.Filter = "PDF 文件|*.pdf"}
                    ' A file that fails to open throws out of RunCommand once the dialog has
                    ' closed.
                    If d.ShowDialog(Me) = DialogResult.OK Then OpenFile(d.FileName)
                End Using
            Case "first" : GoPage(0)
            Case "prev" : GoPage(_page - 1)
            Case "next" : GoPage(_page + 1)
            Case "last" : GoPage(_count - 1)
            Case "fit" : _fit = True : ShowPage()
            Case "actual" : _fit = False : _zoom = 1.0F : ShowPage()
            ' Clockwise adds one quarter turn. Counter-clockwise adds three, which is one turn
            ' back modulo 4, keeping _rot within 0 to 3.
            Case "rotcw" : _rot = (_rot + 1) Mod 4 : ShowPage()
            Case "rotccw" : _rot = (_rot + 3) Mod 4 : ShowPage()
            Case "full" : SetFull(Not _full)
            Case "grid" : ShowGrid(Not _grid.Visible)
            Case "folder"
                Try
                    ' Any failure to start explorer.exe is swallowed.
                    Process.Start("explorer.exe", "/select,""" & _file & """")
                Catch
                End Try
            Case "copy"
                Dim files As New Specialized.StringCollection()
                files.Add(_file)
                ' Puts the file itself on the clipboard as a file-drop list.
                Clipboard.SetFileDropList(files)
            Case "copyto"
                Using d As New SaveFileDialog() With {.FileName = Path.GetFileName(_file), .Filter = "PDF 文件|*.pdf"}
                    ' The third argument lets the copy overwrite an existing target.
                    If d.ShowDialog(Me) = DialogResult.OK Then File.Copy(_file, d.FileName, True)
                End Using
            Case "print"
                Using d As New PrintDialog() With {.Document = MakePrintDocument(), .UseEXDialog = True}
                    If d.ShowDialog(Me) = DialogResult.OK Then d.Document.Print()
                End Using
            Case "delete"
                If MessageBox.Show(Me, "删除文件 " & _file & " ？", "删除", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    ' The path is kept because CloseDoc clears _file. Closing first also releases
                    ' PDFium's hold on the file before it is deleted.
                    Dim f As String = _file
                    CloseDoc()
                    File.Delete(f)
                End If
            ' InputBox returns an empty string on Cancel, which RenameTo ignores.
            Case "rename" : RenameTo(InputBox("新文件名：", "重命名", Path.GetFileName(_file)))
            Case "info" : MessageBox.Show(Me, InfoText(), "文件信息")
            Case "keys" : MessageBox.Show(Me, KeysHelp, "快捷键")
            Case "gear" : ShowSettings()
        End Select
    End Sub

    ''' <summary>
    ''' Mono runs this outside the loop that reports errors, so they are handed to ThreadException.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Try
            ' HandleKey is tried first; keys it does not take go on to the base processing.
            Return HandleKey(keyData) OrElse MyBase.ProcessCmdKey(msg, keyData)
        Catch ex As Exception
            Application.OnThreadException(ex)
            ' The key counts as handled once its error has been reported.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' In the page grid only Esc is taken; the other keys move through the thumbnails.
    ''' </summary>
    Friend Function HandleKey(keyData As Keys) As Boolean
        ' Returning False lets the grid's list handle arrows, Home and End itself.
        If _grid.Visible AndAlso keyData <> Keys.Escape Then Return False
        Dim cmd As String
        Select Case keyData
            Case Keys.Control Or Keys.O : cmd = "open"
            Case Keys.Home : cmd = "first"
            Case Keys.PageUp, Keys.Left : cmd = "prev"
            Case Keys.PageDown, Keys.Right : cmd = "next"
            Case Keys.End : cmd = "last"
            Case Keys.F11 : cmd = "full"
            Case Keys.Escape
                ' Esc leaves the grid first, then full screen. With neither active, the key is not
                ' taken.
                If _grid.Visible Then
                    cmd = "grid"
                ElseIf _full Then
                    cmd = "full"
                Else
                    Return False
                End If
            Case Else : Return False
        End Select
        RunCommand(cmd)
        Return True
    End Function

    ' ================== 文件命令 ==================
    ''' <summary>
    ''' Prints every page on its own sheet, fitted to the margins in the current rotation.
    ''' </summary>
    Friend Function MakePrintDocument() As PrintDocument
        Dim doc As New PrintDocument() With {.DocumentName = Path.GetFileName(_file)}
        ' i is shared by both handlers and counts pages through one print job.
        Dim i As Integer = 0
        ' Resetting i at BeginPrint lets the same document be printed more than once.
        AddHandler doc.BeginPrint, Sub() i = 0
        AddHandler doc.PrintPage, Sub(s, e)
                                      Dim sz As SizeF = PageSize(i)
                                      Dim m As Rectangle = e.MarginBounds
                                      ' Scales the page into the margin box while keeping its
                                      ' shape. For example, a 300×400 page in a 650×900 box gives
                                      ' k = min(2.167, 2.25) = 2.167, so 650×867.
                                      Dim k As Single = Math.Min(m.Width / sz.Width, m.Height / sz.Height)
                                      Dim w As Integer = CInt(sz.Width * k), h As Integer = CInt(sz.Height * k)
                                      ' 单位为 1/100 英寸，按 200 dpi 渲染
                                      Using bmp As Bitmap = Pdfium.Render(_doc, i, w * 2, h * 2, _rot)
                                          ' Centred in the margin box. The double-size bitmap is
                                          ' drawn into w×h hundredths of an inch.
                                          e.Graphics.DrawImage(bmp, m.X + (m.Width - w) \ 2, m.Y + (m.Height - h) \ 2, w, h)
                                      End Using
                                      i += 1
                                      ' Stops after the last page, so each page prints once.
                                      e.HasMorePages = i < _count
                                  End Sub
        Return doc
    End Function

    ''' <summary>
    ''' An empty or unchanged name does nothing. PDFium holds the file open, so the document is
    ''' closed first and reopened on the same page, under the old name when the move fails.
    ''' </summary>
    Private Sub RenameTo(name As String)
        If String.IsNullOrEmpty(name) OrElse name = Path.GetFileName(_file) Then Return
        ' newPath starts as oldPath, so a failure inside Path.Combine also falls back to reopening
        ' the old file.
        Dim oldPath As String = _file, page As Integer = _page, newPath As String = oldPath
        CloseDoc()
        Try
            ' A rooted name makes Path.Combine return that name alone, so the file can leave its
            ' folder.
            newPath = Path.Combine(Path.GetDirectoryName(oldPath), name)
            File.Move(oldPath, newPath)
        Catch ex As Exception
            MessageBox.Show(Me, "重命名失败：" & ex.Message, "重命名", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            newPath = oldPath
        End Try
        ' OpenFile clamps the saved page, but it still throws if the file cannot be opened.
        OpenFile(newPath, page)
    End Sub

    Friend Function InfoText() As String
        ' FileInfo is read fresh, so size and time reflect the file on disk now.
        Dim fi As New FileInfo(_file)
        Dim s As SizeF = PageSize(_page)
        ' Converts points to millimetres with ×25.4/72. For example, a 300×400-point page gives
        ' 105.8 × 141.1 mm.
        Return "文件名：" & fi.Name & vbCrLf & "位置：" & fi.DirectoryName & vbCrLf &
            "大小：" & fi.Length.ToString("N0") & " 字节" & vbCrLf & "修改时间：" & fi.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss") & vbCrLf &
            "页数：" & _count & vbCrLf & "当前页尺寸：" & (s.Width * 25.4 / 72).ToString("0.#") & " × " & (s.Height * 25.4 / 72).ToString("0.#") & " mm"
    End Function

    ' ================== 设置、托盘与单实例 ==================
    Private Sub ShowSettings()
        Dim auto As Boolean
        Using k As RegistryKey = Registry.CurrentUser.OpenSubKey(RunKey)
            ' Autostart counts as on when the per-user Run key holds this program's value,
            ' whatever its content.
            auto = k IsNot Nothing AndAlso k.GetValue("SyveRa") IsNot Nothing
        End Using
        Using d As New SettingsForm(AppConfig.RenderCap, AppConfig.DefaultZoom, auto, AppConfig.CloseMode, AppConfig.UiSize)
            ' Cancel changes nothing; settings apply only on OK.
            If d.ShowDialog(Me) <> DialogResult.OK Then Return
            AppConfig.RenderCap = d.RenderCap
            AppConfig.DefaultZoom = d.DefaultZoom
            AppConfig.CloseMode = d.CloseMode
            AppConfig.UiSize = d.UiSize
            AppConfig.Save()
            Using k As RegistryKey = Registry.CurrentUser.CreateSubKey(RunKey)
                ' The value quotes the executable path and adds /tray, so a logon start stays
                ' hidden in the tray. False makes removing a missing value a no-op.
                If d.AutoStart Then k.SetValue("SyveRa", """" & Application.ExecutablePath & """ /tray") Else k.DeleteValue("SyveRa", False)
            End Using
        End Using
        ' Icons and window size follow the new UiSize, and the page is rendered again for a
        ' changed RenderCap.
        ApplyUiSize()
        ShowPage()
    End Sub

    ''' <summary>
    ''' Only a close by the user is turned into hiding; shutdown and Application.Exit end the program.
    ''' </summary>
    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' CloseMode 2 lets the close go ahead. Mode 0 hides and keeps the document; mode 1 hides
        ' after closing it.
        If e.CloseReason <> CloseReason.UserClosing OrElse AppConfig.CloseMode = 2 Then Return
        e.Cancel = True
        If AppConfig.CloseMode = 1 Then CloseDoc()
        _tray.Visible = True
        Hide()
    End Sub

    Private Sub MainForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Disposing the icon removes it from the notification area when the form really closes.
        _tray.Dispose()
    End Sub

    ''' <summary>
    ''' The tray icon stays once shown: Mono does not show it again after it was hidden.
    ''' </summary>
    Private Sub ShowFromTray()
        Show()
        ' A minimized window is restored too, because Show alone would leave it minimized.
        If WindowState = FormWindowState.Minimized Then WindowState = FormWindowState.Normal
        Activate()
    End Sub

    ' Mono keeps the errors of BeginInvoke to itself, so they are handed to ThreadException.
    Private Sub Receive(msg As String)
        Try
            ShowFromTray()
            ' An empty message only brings the window forward.
            If msg <> "" Then OpenFile(msg)
        Catch ex As Exception
            Application.OnThreadException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' One message per connection, for as long as the program runs; a failure waits and listens again.
    ''' </summary>
    Private Shared Sub Listen()
        Do
            Try
                ' A new server is made for each connection, and it is closed after its one
                ' message.
                Using server As New NamedPipeServerStream(Program.PipeName, PipeDirection.In)
                    server.WaitForConnection()
                    ' Reads to the end of the stream, so the client must close its side; the text
                    ' is UTF-8 without a BOM.
                    Dim msg As String = New StreamReader(server, New UTF8Encoding(False)).ReadToEnd()
                    Dim f As MainForm = _receiver
                    ' A message for a disposed receiver is dropped. BeginInvoke moves the work
                    ' onto the UI thread, where PDFium has to be called.
                    If Not f.IsDisposed Then f.BeginInvoke(New MethodInvoker(Sub() f.Receive(msg)))
                End Using
            Catch
                ' The pause keeps a repeating failure from spinning the loop.
                Thread.Sleep(1000)
            End Try
        Loop
    End Sub
End Class
