<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestHelpers
    ' 把三页测试 PDF 复制到新的临时文件夹
    Function TempPdf() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(dir)
        Dim file As String = Path.Combine(dir, "three.pdf")
        ' The random folder name gives each call its own copy, so no two tests share or lock the
        ' same file.
        IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "three.pdf"), file)
        Return file
    End Function

    ' 按 Program.vb 的方式显示主窗口，设置取默认值
    Function Start(ParamArray args As String()) As MainForm
        AppConfig.Load()
        ' These values are set after Load, so whatever settings were saved on disk cannot change
        ' how a test behaves.
        AppConfig.RenderCap = 4 : AppConfig.DefaultZoom = "fit" : AppConfig.CloseMode = 0 : AppConfig.UiSize = 0 : AppConfig.UpdateApiUrl = Nothing
        ToolStripManager.Renderer = New DarkRenderer()
        Dim f As New MainForm(args)
        f.Show()
        ' Pending messages are processed here, so the window has shown and laid out before the
        ' test acts on it.
        Application.DoEvents()
        Return f
    End Function

    Sub Click(f As MainForm, key As String)
        f._bar.Items(key).PerformClick()
    End Sub

    ' 在下一个模态对话框自己的消息循环里操作它
    Sub OnDialog(act As Action(Of Form))
        ' Start this before the code that opens the dialog; ShowDialog blocks, and the 200 ms
        ' ticks then fire inside the dialog's own loop.
        Dim t As New Timer() With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               Dim d As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) x.Modal)
                               If d Is Nothing Then Return
                               ' The timer is disposed before act runs, so the action runs only
                               ' once.
                               t.Dispose()
                               act(d)
                           End Sub
        t.Start()
    End Sub

    Function Find(Of T As Control)(root As Control, Optional match As Func(Of T, Boolean) = Nothing) As T
        For Each c As Control In root.Controls
            Dim hit As T = TryCast(c, T)
            ' The search is depth-first: a control that has the wrong type or fails match is
            ' searched into through its children.
            If hit Is Nothing OrElse (match IsNot Nothing AndAlso Not match(hit)) Then hit = Find(c, match)
            If hit IsNot Nothing Then Return hit
        Next
        Return Nothing
    End Function

    ' 在文件对话框里填入路径并确认
    Sub ChooseFile(d As Form, file As String)
        Find(Of ComboBox)(d, Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = file
        ' The dialog's AcceptButton must be a Button.
        DirectCast(d.AcceptButton, Button).PerformClick()
    End Sub
End Module
