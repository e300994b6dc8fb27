''' <summary>
''' Re-exposes the strip's mouse-move and mouse-leave notifications as the MoveEx and LeaveEx
''' events, each raised after the base handler runs, with this strip as sender.
''' </summary>
Friend Class HotToolStrip
    Inherits ToolStrip
    Public Event MoveEx(ByVal sender As Object, ByVal e As MouseEventArgs)
    Public Event LeaveEx(ByVal sender As Object, ByVal e As EventArgs)

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        RaiseEvent MoveEx(Me, e)
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        RaiseEvent LeaveEx(Me, e)
    End Sub

End Class
