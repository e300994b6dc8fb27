Partial Class SettingsForm
    Inherits Form

    Private _trk As TrackBar, _lblCap As Label, _cboZoom As ComboBox, _cboClose As ComboBox, _cboUi As ComboBox, _chkAuto As CheckBox
    Private _assocStatus As Label, _btnAddAssoc As Button, _btnRemoveAssoc As Button
    Private _verLink As LinkLabel, _btnHelp As Button
    Private _btnOk As Button, _btnCancel As Button

    Private Sub InitializeComponent()
        Me.Text = "设置 - SyveRa"
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False : Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Font = New Font("Microsoft YaHei UI", 9.0F)
        Me.ClientSize = New Size(360, 464)
        Me.KeyPreview = True

        ' 关联
        Dim associateTip As New Label() With {.Text = "文件关联：加入 PDF 的「打开方式」列表（当前用户）", .Left = 12, .Top = 20, .AutoSize = True}
        _assocStatus = New Label() With {.Left = 12, .Top = 42, .AutoSize = True, .ForeColor = SystemColors.GrayText}
        _btnAddAssoc = New Button() With {.Text = "添加关联", .Left = 12, .Top = 112, .Width = 100}
        _btnRemoveAssoc = New Button() With {.Text = "移除关联", .Left = 124, .Top = 112, .Width = 100}
        AddHandler _btnAddAssoc.Click, AddressOf AddAssoc_Click
        AddHandler _btnRemoveAssoc.Click, AddressOf RemoveAssoc_Click
        Dim grpAssoc As New GroupBox() With {.Text = "关联", .Left = 12, .Top = 10, .Width = 336, .Height = 150}
        grpAssoc.Controls.AddRange(New Control() {associateTip, _assocStatus, _btnAddAssoc, _btnRemoveAssoc})

        _cboClose = New ComboBox() With {.Left = 12, .Top = 20, .Width = 312, .DropDownStyle = ComboBoxStyle.DropDownList}
        _cboClose.Items.AddRange(New Object() {"开启加速(关闭时到托盘待命)", "开启加速(关闭时停止播放到托盘待命)", "禁用加速(关闭时退出)"})
        _cboClose.SelectedIndex = Math.Max(0, Math.Min(2, CloseMode))
        Dim grpClose As New GroupBox() With {.Text = "加速", .Left = 12, .Top = 166, .Width = 336, .Height = 56}
        grpClose.Controls.Add(_cboClose)

        _chkAuto = New CheckBox() With {.Text = "开机自动在托盘待命", .Left = 12, .Top = 19, .AutoSize = True, .Checked = AutoStart}
        Dim grpStartup As New GroupBox() With {.Text = "启动", .Left = 12, .Top = 228, .Width = 336, .Height = 48}
        grpStartup.Controls.Add(_chkAuto)

        _cboUi = New ComboBox() With {.Left = 12, .Top = 19, .Width = 312, .DropDownStyle = ComboBoxStyle.DropDownList}
        _cboUi.Items.Add("大（1000×700）")
        _cboUi.Items.Add("中（707×509）")
        _cboUi.Items.Add("小（500×360）")
        _cboUi.SelectedIndex = Math.Max(0, Math.Min(2, UiSize))
        Dim grpUi As New GroupBox() With {.Text = "界面", .Left = 12, .Top = 282, .Width = 336, .Height = 48}
        grpUi.Controls.Add(_cboUi)


        ' —— 其他 ——（GroupBox + 控件）
        Dim lblCap As New Label() With {.Text = "渲染清晰度上限：", .Left = 12, .Top = 24, .AutoSize = True}
        _trk = New TrackBar() With {.Left = 100, .Top = 18, .Width = 158, .Height = 24, .AutoSize = False, .Minimum = 1, .Maximum = 8, .TickFrequency = 1, .TickStyle = TickStyle.None}
        _trk.Value = CInt(Me.RenderCap)
        _lblCap = New Label() With {.Text = "", .Left = 264, .Top = 24, .AutoSize = True}
        Dim lblZoom As New Label() With {.Text = "打开文件默认视图：", .Left = 12, .Top = 52, .AutoSize = True}
        _cboZoom = New ComboBox() With {.Left = 140, .Top = 48, .Width = 180, .DropDownStyle = ComboBoxStyle.DropDownList}
        _cboZoom.Items.AddRange(New Object() {"适应窗口", "实际大小"})
        _cboZoom.SelectedIndex = If(Me.DefaultZoom = "actual", 1, 0)

        Dim grpOther As New GroupBox() With {.Text = "其它", .Left = 12, .Top = 336, .Width = 336, .Height = 82}
        grpOther.Controls.AddRange(New Control() {lblCap, _trk, _lblCap, lblZoom, _cboZoom})

        ' —— 底栏 ——
        _btnHelp = New Button() With {.Text = "帮助", .Left = 140, .Top = 428, .Width = 56}
        AddHandler _btnHelp.Click, Sub() OpenUrl("https://support.example/software.php?id=32")
        _btnOk = New Button() With {.Text = "确定", .Left = 198, .Top = 428, .Width = 72, .DialogResult = DialogResult.OK}
        _btnCancel = New Button() With {.Text = "取消", .Left = 278, .Top = 428, .Width = 72, .DialogResult = DialogResult.Cancel}
        Me.AcceptButton = _btnOk : Me.CancelButton = _btnCancel

        ' —— 左下角版本检测 —— 启动时异步落定，不阻塞
        _verLink = New LinkLabel() With {
            .Text = "正在检查更新…",
            .Location = New Point(16, 433),
            .AutoSize = True,
            .LinkBehavior = LinkBehavior.HoverUnderline,
            .ForeColor = SystemColors.GrayText
        }
        AddHandler _verLink.LinkClicked, Sub() OpenUrl(_verLink.Tag)

        Me.Controls.AddRange(New Control() {grpAssoc, grpClose, grpStartup, grpUi, grpOther, _btnHelp, _btnOk, _btnCancel, _verLink})
        UpdateCapLabel()
        AddHandler _trk.ValueChanged, Sub(s2, e2) UpdateCapLabel()
        RefreshAssocStatus()
    End Sub
End Class
