Imports Microsoft.Win32

Public Class SettingsTests
    Private Const RunKey As String = "Software\Microsoft\Windows\CurrentVersion\Run"

    Private Shared Function UiBox(d As Form) As ComboBox
        ' Finds the UI size box by one of its captions.
        Return Find(Of ComboBox)(d, Function(c) c.Items.Contains("小（500×360）"))
    End Function

    <Fact>
    Sub OkSavesAndAppliesCancelKeeps()
        Using f As MainForm = Start(TempPdf())
            OnDialog(Sub(d)
                         ' A change that is then cancelled leaves the config and the window size
                         ' as they were.
                         UiBox(d).SelectedIndex = 1
                         d.DialogResult = DialogResult.Cancel
                     End Sub)
            Click(f, "gear")
            Assert.Equal(0, AppConfig.UiSize)
            Assert.Equal(New Size(1000, 700), f.Size)
            OnDialog(Sub(d)
                         ' Index 2 is the smallest size: a 500×360 window and 20-pixel icons, also
                         ' written to the config file.
                         UiBox(d).SelectedIndex = 2
                         DirectCast(d.AcceptButton, Button).PerformClick()
                     End Sub)
            Click(f, "gear")
            Assert.Equal(New Size(500, 360), f.Size)
            Assert.Equal(New Size(20, 20), f._bar.Items("open").Image.Size)
            Assert.Contains("""UiSize"": 2", IO.File.ReadAllText(AppConfig.ConfigPath))
        End Using
    End Sub

    <Fact>
    Sub AutoStartWritesAndRemovesTheRunValueAndTrayStartShowsNoWindow()
        Dim seen As Boolean
        ' Starts with no Run value, so the box first shows unchecked and then reflects the
        ' previous round's choice.
        Registry.CurrentUser.CreateSubKey(RunKey).DeleteValue("SyveRa", False)
        Using f As MainForm = Start()
            For Each auto In {True, False}
                OnDialog(Sub(d)
                             Dim box As CheckBox = Find(Of CheckBox)(d)
                             seen = box.Checked
                             box.Checked = auto
                             DirectCast(d.AcceptButton, Button).PerformClick()
                         End Sub)
                Click(f, "gear")
                Assert.Equal(Not auto, seen)
                Using k As RegistryKey = Registry.CurrentUser.OpenSubKey(RunKey)
                    ' On stores the quoted executable path plus /tray; off removes the value.
                    Assert.Equal(If(auto, """" & Application.ExecutablePath & """ /tray", Nothing), k.GetValue("SyveRa"))
                End Using
            Next
        End Using
        ' A /tray start keeps the form hidden and shows only the tray icon.
        Using f As MainForm = Start("/tray")
            Assert.False(f.Visible)
            Assert.True(f._tray.Visible)
        End Using
    End Sub

    <Fact>
    Sub CloseModesHideKeepCloseOrExit()
        ' Mode 0 hides and keeps the document, mode 1 hides with it closed, and mode 2 closes and
        ' disposes the form.
        For Each mode In {0, 1, 2}
            Using f As MainForm = Start(TempPdf())
                AppConfig.CloseMode = mode
                f.Close()
                Assert.Equal(mode = 2, f.IsDisposed)
                If mode < 2 Then
                    Assert.False(f.Visible)
                    Assert.True(f._tray.Visible)
                    Assert.Equal(If(mode = 0, "1 / 3", "0 / 0"), f._lblPage.Text)
                End If
            End Using
        Next
    End Sub

    <Fact>
    Sub PipeMessageOpensTheFileAndShowsTheWindow()
        Dim file As String = TempPdf()
        Using f As MainForm = Start()
            ' Hidden first, so the test can see the message bring the window back.
            f.Hide()
            Using client As New Pipes.NamedPipeClientStream(".", Program.PipeName, Pipes.PipeDirection.Out)
                client.Connect(3000)
                ' Closing the writer closes the pipe, which lets ReadToEnd finish on the listening
                ' side.
                Using writer As New StreamWriter(client, New Text.UTF8Encoding(False))
                    writer.Write(file)
                End Using
            End Using
            Dim until As Date = Date.Now.AddSeconds(5)
            ' The message arrives through BeginInvoke, so the UI loop is pumped until the label
            ' changes or 5 seconds pass.
            Do While f._lblPage.Text = "0 / 0" AndAlso Date.Now < until
                Application.DoEvents()
            Loop
            Assert.Equal("1 / 3", f._lblPage.Text)
            Assert.True(f.Visible)
        End Using
    End Sub

    <Fact>
    Sub AssociationAddThenRemove()
        Dim states As New List(Of String)
        Dim apps As String = "Software\Classes\Applications\SyveRa.exe"
        ' 只有"打开方式"项时（如提权修复所写）移除，不再登记本程序
        Registry.CurrentUser.DeleteSubKeyTree(apps, False)
        Registry.CurrentUser.CreateSubKey("Software\Classes\.pdf\OpenWithProgids").SetValue("SyveRa.Document", "")
        Using f As MainForm = Start()
            OnDialog(Sub(d)
                         Dim status As Label = Find(Of Label)(d, Function(l) l.Text.StartsWith("当前状态"))
                         For Each caption In {"移除关联", "添加关联", "移除关联"}
                             ' After each button press, records the status text and whether the
                             ' Applications key exists.
                             Find(Of Button)(d, Function(b) b.Text = caption).PerformClick()
                             states.Add(status.Text & "|" & (Registry.CurrentUser.OpenSubKey(apps) IsNot Nothing))
                         Next
                         d.DialogResult = DialogResult.Cancel
                     End Sub)
            Click(f, "gear")
        End Using
        ' Remove leaves no Applications key, add creates it, and a second remove reports not
        ' associated while the key stays.
        Assert.Equal({"当前状态：未关联 PDF|False", "当前状态：已关联 PDF|True", "当前状态：未关联 PDF|True"}, states)
    End Sub

    <Fact>
    Sub UpdateLinkShowsFailedNoUpdateOrNewVersion()
        ' A random port between 18000 and 18999 makes a clash with another listener less likely.
        Dim port As Integer = 18000 + New Random().Next(1000)
        ' 发布列表|链接文字；列表为空时不启动服务
        For Each c In {"|连接失败 点击帮助", "0.9.0@2026-01-01|暂无更新 点击赞助", "1.1.0@2026-01-01 1.3.0@2026-11-02|有新版本 1.3.0.0 点击下载"}
            Dim releases As String = c.Split("|"c)(0)
            ' With no releases no server is started, so the check cannot connect.
            Dim server As Net.HttpListener = If(releases = "", Nothing, UpdateServer.Start(port, releases.Split(" "c)))
            Dim link As String = Nothing
            Using f As MainForm = Start()
                ' Points the update check at the local server on this run's port.
                AppConfig.UpdateApiUrl = "http://127.0.0.1:" & port & "/check"
                OnDialog(Sub(d)
                             Dim l As LinkLabel = Find(Of LinkLabel)(d)
                             Dim until As Date = Date.Now.AddSeconds(10)
                             ' Pumps messages until the link leaves its checking text or 10
                             ' seconds pass.
                             Do While l.Text = "正在检查更新…" AndAlso Date.Now < until
                                 Application.DoEvents()
                             Loop
                             link = l.Text
                             d.DialogResult = DialogResult.Cancel
                         End Sub)
                Click(f, "gear")
            End Using
            ' Stopped after each case so the next case can listen on the same port.
            If server IsNot Nothing Then server.Stop()
            ' The expected text names the highest release, 1.3.0, in four-part form.
            Assert.Equal(c.Split("|"c)(1), link)
        Next
    End Sub
End Class
