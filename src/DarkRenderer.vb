''' <summary>
''' Dark toolbar and menus, so IconFactory's light glyphs show; hover and pressed items are lit.
''' </summary>
Friend Class DarkRenderer
    Inherits ToolStripProfessionalRenderer

    ''' <summary>
    ''' Back fills the strip and idle items. Hover marks the item under the mouse and also colours
    ''' separators. Pressed takes priority when an item is both pressed and selected.
    ''' </summary>
    Private Shared ReadOnly Back As Color = Color.FromArgb(45, 45, 48)
    Private Shared ReadOnly Hover As Color = Color.FromArgb(70, 70, 76)
    Private Shared ReadOnly Pressed As Color = Color.FromArgb(0, 122, 204)
    Private Shared ReadOnly Fore As Color = Color.FromArgb(235, 235, 235)

    ''' <summary>
    ''' Pressed is checked before Selected, so a button held down under the mouse gets the Pressed
    ''' colour. The fill starts at Point.Empty because it is drawn in the item's own coordinates.
    ''' </summary>
    Private Shared Sub FillItem(e As ToolStripItemRenderEventArgs)
        Dim c As Color = If(e.Item.Pressed, Pressed, If(e.Item.Selected, Hover, Back))
        Using br As New SolidBrush(c) : e.Graphics.FillRectangle(br, New Rectangle(Point.Empty, e.Item.Size)) : End Using
    End Sub

    Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
        Using br As New SolidBrush(Back) : e.Graphics.FillRectangle(br, e.AffectedBounds) : End Using
    End Sub

    ''' <summary>
    ''' Left empty so no lighter border line is drawn around the dark strip.
    ''' </summary>
    Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
    End Sub

    ''' <summary>
    ''' Left empty so menus get no light image-margin column beside their items.
    ''' </summary>
    Protected Overrides Sub OnRenderImageMargin(e As ToolStripRenderEventArgs)
    End Sub

    Protected Overrides Sub OnRenderButtonBackground(e As ToolStripItemRenderEventArgs)
        FillItem(e)
    End Sub

    Protected Overrides Sub OnRenderMenuItemBackground(e As ToolStripItemRenderEventArgs)
        FillItem(e)
    End Sub

    Protected Overrides Sub OnRenderOverflowButtonBackground(e As ToolStripItemRenderEventArgs)
        FillItem(e)
        ' The base arrow is drawn over the whole item in Fore, because FillItem has replaced the
        ' normal background drawing.
        MyBase.OnRenderArrow(New ToolStripArrowRenderEventArgs(e.Graphics, e.Item, New Rectangle(Point.Empty, e.Item.Size), Fore, ArrowDirection.Down))
    End Sub

    Protected Overrides Sub OnRenderSeparator(e As ToolStripSeparatorRenderEventArgs)
        ' Draws a vertical line centred in the item, inset 4 pixels at the top and bottom. For
        ' example, a 6×25 separator gets a line at x = 3 from y = 4 to y = 21.
        Dim x As Integer = e.Item.Width \ 2
        Using p As New Pen(Hover) : e.Graphics.DrawLine(p, x, 4, x, e.Item.Height - 4) : End Using
    End Sub

    Protected Overrides Sub OnRenderItemText(e As ToolStripItemTextRenderEventArgs)
        ' Every item's text is forced to Fore, whatever colour is set on the item.
        e.TextColor = Fore
        MyBase.OnRenderItemText(e)
    End Sub

    Protected Overrides Sub OnRenderArrow(e As ToolStripArrowRenderEventArgs)
        ' Arrows are forced to Fore as well, so they stay visible on the dark fill.
        e.ArrowColor = Fore
        MyBase.OnRenderArrow(e)
    End Sub
End Class
