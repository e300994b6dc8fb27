Partial Class MainForm
    Inherits Form

    Friend _bar As HotToolStrip, _lblPage As ToolStripLabel
    Friend _view As Panel, _pic As PictureBox, _grid As ListView
    Friend _tray As NotifyIcon

    Private Sub InitializeComponent()
        Me.Text = "SyveRa"
        Me.Font = New Font("Microsoft YaHei UI", 9.0F)
        Me.StartPosition = FormStartPosition.CenterScreen

        ' 工具栏：键=提示，| 为分隔线，# 为页码
        _bar = New HotToolStrip() With {.GripStyle = ToolStripGripStyle.Hidden, .Dock = DockStyle.Top, .AutoSize = False}
        _lblPage = New ToolStripLabel() With {.Text = "0 / 0"}
        For Each entry As String In ToolKeys.Split(" "c)
            If entry = "|" Then
                _bar.Items.Add(New ToolStripSeparator())
            ElseIf entry = "#" Then
                _bar.Items.Add(_lblPage)
            Else
                Dim kv As String() = entry.Split("="c)
                Dim b As New ToolStripButton() With {.Name = kv(0), .ToolTipText = kv(1), .DisplayStyle = ToolStripItemDisplayStyle.Image, .ImageScaling = ToolStripItemImageScaling.None}
                AddHandler b.Click, Sub(s, e) RunCommand(DirectCast(s, ToolStripItem).Name)
                _bar.Items.Add(b)
            End If
        Next
        AddHandler _bar.LeaveEx, Sub() If _full Then _bar.Visible = False

        ' 页面：深色底，居中，超出时滚动
        _view = New Panel() With {.Dock = DockStyle.Fill, .AutoScroll = True, .BackColor = Color.FromArgb(40, 40, 40)}
        _pic = New PictureBox() With {.SizeMode = PictureBoxSizeMode.StretchImage}
        _view.Controls.Add(_pic)
        AddHandler _view.Resize, Sub() If _fit Then ShowPage() Else CenterPage()
        For Each c As Control In New Control() {_view, _pic}
            AddHandler c.MouseMove, AddressOf View_MouseMove
            AddHandler c.MouseWheel, AddressOf View_MouseWheel
        Next

        ' 页面网格
        _grid = New ListView() With {.Dock = DockStyle.Fill, .Visible = False, .MultiSelect = False, .Activation = ItemActivation.OneClick,
            .BackColor = Color.FromArgb(40, 40, 40), .ForeColor = Color.FromArgb(235, 235, 235),
            .LargeImageList = New ImageList() With {.ColorDepth = ColorDepth.Depth32Bit}}
        AddHandler _grid.ItemActivate, Sub() If _grid.SelectedIndices.Count > 0 Then _page = _grid.SelectedIndices(0) : ShowGrid(False)

        ' 托盘
        Dim menu As New ContextMenuStrip()
        menu.Items.Add("打开", Nothing, Sub() ShowFromTray())
        menu.Items.Add("退出", Nothing, Sub() Application.Exit())
        _tray = New NotifyIcon() With {.Text = "SyveRa", .Icon = Me.Icon, .ContextMenuStrip = menu}
        AddHandler _tray.DoubleClick, Sub() ShowFromTray()

        Me.Controls.AddRange(New Control() {_view, _grid, _bar})
    End Sub
End Class
