' Produces small single-colour toolbar glyphs as bitmaps drawn with GDI+ vector calls, chosen by a
' key name and a pixel size. GetIcon looks in a shared cache first and calls DrawIcon only on a
' miss. DrawIcon lays out every shape on a 20-unit grid and scales that grid to the requested
' size, so one set of coordinates serves every size. Repeat requests for the same key and size get
' back the cached Bitmap object. A key that matches no case produces an empty transparent bitmap,
' which is cached like any other.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D

Module IconFactory

    ''' <summary>
    ''' Entries are never removed, so each key and size pair drawn stays in memory for the life of
    ''' the process.
    ''' </summary>
    Private ReadOnly _cache As New Dictionary(Of String, Bitmap)()
    Private Const BaseIconSize As Integer = 20

    Public Function GetIcon(key As String, size As Integer) As Bitmap
        ' A size of zero or less falls back to 20, so GetIcon("fit", 0) uses the cache key
        ' "fit|20".
        If size <= 0 Then size = BaseIconSize
        Dim cacheKey As String = key & "|" & size.ToString()
        Dim bmp As Bitmap = Nothing

        ' The lock covers only the lookup and the store. Drawing happens outside it, so a slow
        ' draw does not block lookups for other icons.
        SyncLock _cache
            If _cache.TryGetValue(cacheKey, bmp) Then Return bmp
        End SyncLock

        bmp = DrawIcon(key, size)
        ' The indexer overwrites any entry stored in the meantime instead of throwing, as Add
        ' would on a duplicate key.
        SyncLock _cache : _cache(cacheKey) = bmp : End SyncLock
        Return bmp
    End Function

    Private Function DrawIcon(key As String, size As Integer) As Bitmap
        ' A new Bitmap starts fully transparent, so only the strokes drawn below are visible.
        Dim bmp As New Bitmap(size, size)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.SmoothingMode = SmoothingMode.AntiAlias
            ' For a 32-pixel icon the scale is 1.6, so the grid point (17.5, 17.5) lands at (28,
            ' 28). The 1.6 pen width becomes about 2.56 pixels, so strokes stay in proportion.
            Dim scale As Single = size / CSng(BaseIconSize)
            g.ScaleTransform(scale, scale)

            ' One light grey is used for both strokes and fills, so every glyph has the same
            ' colour.
            Using pen As New Pen(Color.FromArgb(235, 235, 235), 1.6F)
                Using br As New SolidBrush(Color.FromArgb(235, 235, 235))
                    Select Case key
                        ' The text "1:1" is centred inside the same rectangle as the frame. Its
                        ' font size is scaled along with the grid.
                        Case "actual"
                            g.DrawRectangle(pen, 1.5F, 2.5F, 17.0F, 15.0F)
                            Using f As New Font("Segoe UI", 6.5F, FontStyle.Bold)
                                Using sf As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
                                    g.DrawString("1:1", f, br, New RectangleF(1.5F, 2.5F, 17.0F, 15.0F), sf)
                                End Using
                            End Using
                        ' A centre square spans 7 to 13. Four diagonal strokes run from the
                        ' corners toward it, each ending in an L-shaped head; for example, (2.5,
                        ' 2.5) to (6, 6) has arms back to (6, 3.5) and (3.5, 6).
                        Case "fit"
                            g.DrawRectangle(pen, 7.0F, 7.0F, 6.0F, 6.0F)
                            g.DrawLines(pen, {New PointF(2.5F, 2.5F), New PointF(6.0F, 6.0F)})
                            g.DrawLines(pen, {New PointF(6.0F, 3.5F), New PointF(6.0F, 6.0F), New PointF(3.5F, 6.0F)})
                            g.DrawLines(pen, {New PointF(17.5F, 2.5F), New PointF(14.0F, 6.0F)})
                            g.DrawLines(pen, {New PointF(14.0F, 3.5F), New PointF(14.0F, 6.0F), New PointF(16.5F, 6.0F)})
                            g.DrawLines(pen, {New PointF(2.5F, 17.5F), New PointF(6.0F, 14.0F)})
                            g.DrawLines(pen, {New PointF(3.5F, 14.0F), New PointF(6.0F, 14.0F), New PointF(6.0F, 16.5F)})
                            g.DrawLines(pen, {New PointF(17.5F, 17.5F), New PointF(14.0F, 14.0F)})
                            g.DrawLines(pen, {New PointF(16.5F, 14.0F), New PointF(14.0F, 14.0F), New PointF(14.0F, 16.5F)})
                        ' This glyph and "last" mirror each other about x = 10: the bar moves from
                        ' 5 to 15 and the chevron tip from 8.5 to 11.5.
                        Case "first"
                            g.DrawLine(pen, 5.0F, 4.0F, 5.0F, 16.0F)
                            g.DrawLines(pen, {New PointF(14.5F, 4.0F), New PointF(8.5F, 10.0F), New PointF(14.5F, 16.0F)})
                        Case "last"
                            g.DrawLine(pen, 15.0F, 4.0F, 15.0F, 16.0F)
                            g.DrawLines(pen, {New PointF(5.5F, 4.0F), New PointF(11.5F, 10.0F), New PointF(5.5F, 16.0F)})
                        ' Four 6-unit squares at 3 and 11 on each axis leave a 2-unit gap between
                        ' them.
                        Case "grid"
                            g.DrawRectangle(pen, 3.0F, 3.0F, 6.0F, 6.0F)
                            g.DrawRectangle(pen, 11.0F, 3.0F, 6.0F, 6.0F)
                            g.DrawRectangle(pen, 3.0F, 11.0F, 6.0F, 6.0F)
                            g.DrawRectangle(pen, 11.0F, 11.0F, 6.0F, 6.0F)
                        ' The two chevrons mirror each other about x = 10: 12.5 pairs with 7.5 and
                        ' the tip 6.5 with 13.5.
                        Case "prev"
                            g.DrawLines(pen, {New PointF(12.5F, 4.0F), New PointF(6.5F, 10.0F), New PointF(12.5F, 16.0F)})
                        Case "next"
                            g.DrawLines(pen, {New PointF(7.5F, 4.0F), New PointF(13.5F, 10.0F), New PointF(7.5F, 16.0F)})
                        Case "rotccw"
                            ' GDI+ measures angles clockwise from the positive x-axis. This arc on
                            ' a radius-6 circle around (10, 10) runs from 210 to 485 degrees,
                            ' leaving an 85-degree gap at the upper left, where the filled
                            ' arrowhead sits.
                            g.DrawArc(pen, 4.0F, 4.0F, 12.0F, 12.0F, 210.0F, 275.0F)
                            g.FillPolygon(br, {New PointF(1.8F, 5.2F), New PointF(6.6F, 4.4F), New PointF(4.2F, 8.6F)})
                        Case "rotcw"
                            ' Starts at -35 degrees with the same 275-degree sweep, leaving the
                            ' gap at the upper right. The arrowhead takes the other polygon's
                            ' points with x replaced by 20 - x, so 1.8 becomes 18.2.
                            g.DrawArc(pen, 4.0F, 4.0F, 12.0F, 12.0F, -35.0F, 275.0F)
                            g.FillPolygon(br, {New PointF(18.2F, 5.2F), New PointF(13.4F, 4.4F), New PointF(15.8F, 8.6F)})
                        ' Four corner brackets, each with 4.5-unit legs, leave the middle of every
                        ' side open.
                        Case "full"
                            g.DrawLines(pen, {New PointF(3.0F, 7.5F), New PointF(3.0F, 3.0F), New PointF(7.5F, 3.0F)})
                            g.DrawLines(pen, {New PointF(12.5F, 3.0F), New PointF(17.0F, 3.0F), New PointF(17.0F, 7.5F)})
                            g.DrawLines(pen, {New PointF(17.0F, 12.5F), New PointF(17.0F, 17.0F), New PointF(12.5F, 17.0F)})
                            g.DrawLines(pen, {New PointF(7.5F, 17.0F), New PointF(3.0F, 17.0F), New PointF(3.0F, 12.5F)})
                        Case "open"
                            ' The outline's top-right corner is cut from (11.5, 2.5) to (16, 7),
                            ' and the next line draws the fold of that corner.
                            g.DrawPolygon(pen, {New PointF(4.0F, 2.5F), New PointF(11.5F, 2.5F), New PointF(16.0F, 7.0F), New PointF(16.0F, 17.5F), New PointF(4.0F, 17.5F)})
                            g.DrawLines(pen, {New PointF(11.5F, 2.5F), New PointF(11.5F, 7.0F), New PointF(16.0F, 7.0F)})
                        Case "folder"
                            g.DrawPolygon(pen, {New PointF(2.0F, 6.0F), New PointF(7.5F, 6.0F), New PointF(9.5F, 8.5F), New PointF(18.0F, 8.5F), New PointF(18.0F, 16.0F), New PointF(2.0F, 16.0F)})
                        Case "copy"
                            ' The second rectangle is the first one moved by (4.5, -3), which
                            ' gives the overlapping-sheets shape.
                            g.DrawRectangle(pen, 3.0F, 6.5F, 9.5F, 10.0F)
                            g.DrawRectangle(pen, 7.5F, 3.5F, 9.5F, 10.0F)
                        Case "copyto"
                            g.DrawRectangle(pen, 2.0F, 6.5F, 8.0F, 9.5F)
                            g.DrawRectangle(pen, 5.5F, 3.5F, 8.0F, 9.5F)
                            ' An arrow along y = 17 sits to the lower right of two smaller sheets.
                            ' Its head strokes reach y = 19.2, still inside the 20-unit grid.
                            g.DrawLine(pen, 13.0F, 17.0F, 18.0F, 17.0F)
                            g.DrawLine(pen, 15.8F, 14.8F, 18.2F, 17.0F)
                            g.DrawLine(pen, 15.8F, 19.2F, 18.2F, 17.0F)
                        Case "print"
                            ' Paper sticks out above the 5-unit body, an output tray sits below
                            ' it, and a filled dot near the right edge of the body serves as an
                            ' indicator.
                            g.DrawPolygon(pen, {New PointF(6.0F, 7.5F), New PointF(6.0F, 2.5F), New PointF(14.0F, 2.5F), New PointF(14.0F, 7.5F)})
                            g.DrawRectangle(pen, 3.0F, 7.5F, 14.0F, 5.0F)
                            g.DrawPolygon(pen, {New PointF(5.0F, 12.5F), New PointF(15.0F, 12.5F), New PointF(15.0F, 17.5F), New PointF(5.0F, 17.5F)})
                            g.FillEllipse(br, 14.1F, 9.2F, 1.5F, 1.5F)
                        Case "delete"
                            ' A lid line and a handle sit above a tapered bin, whose 9-unit top
                            ' narrows to 6.6 units at the bottom, with two vertical slits inside.
                            g.DrawLine(pen, 4.0F, 5.5F, 16.0F, 5.5F)
                            g.DrawLines(pen, {New PointF(8.0F, 5.5F), New PointF(8.0F, 3.0F), New PointF(12.0F, 3.0F), New PointF(12.0F, 5.5F)})
                            g.DrawPolygon(pen, {New PointF(5.5F, 8.0F), New PointF(14.5F, 8.0F), New PointF(13.3F, 17.0F), New PointF(6.7F, 17.0F)})
                            g.DrawLine(pen, 9.0F, 10.0F, 9.0F, 15.0F)
                            g.DrawLine(pen, 11.0F, 10.0F, 11.0F, 15.0F)
                        Case "rename"
                            ' The slanted outline is the pencil shaft, and the filled triangle
                            ' from (4.5, 15.5) down to (2.6, 19) is its tip.
                            g.DrawPolygon(pen, {New PointF(4.5F, 15.5F), New PointF(13.5F, 6.5F), New PointF(15.8F, 8.8F), New PointF(6.8F, 17.8F)})
                            g.FillPolygon(br, {New PointF(4.5F, 15.5F), New PointF(6.8F, 17.8F), New PointF(2.6F, 19.0F)})
                        Case "info"
                            ' A circle encloses a filled dot above a short vertical stem.
                            g.DrawEllipse(pen, 3.0F, 3.0F, 14.0F, 14.0F)
                            g.FillEllipse(br, 9.0F, 6.0F, 2.0F, 2.0F)
                            g.DrawLine(pen, 10.0F, 9.5F, 10.0F, 14.0F)
                        Case "gear"
                            g.DrawEllipse(pen, 5.5F, 5.5F, 9.0F, 9.0F)
                            ' Eight spokes at 45-degree steps run from radius 4.5 to radius 8.5
                            ' around (10, 10). At 0 degrees a spoke goes from (14.5, 10) to (18.5,
                            ' 10); at 90 degrees it goes from (10, 14.5) to (10, 18.5).
                            For angle As Integer = 0 To 315 Step 45
                                Dim rad As Double = angle * Math.PI / 180
                                Dim cosV As Double = Math.Cos(rad)
                                Dim sinV As Double = Math.Sin(rad)
                                g.DrawLine(pen, CSng(10 + 4.5 * cosV), CSng(10 + 4.5 * sinV), CSng(10 + 8.5 * cosV), CSng(10 + 8.5 * sinV))
                            Next
                        Case "keys"
                            ' Inside a keyboard outline, four short key dashes sit 3 units apart
                            ' on y = 9, and a longer space-bar line runs along y = 11.5.
                            g.DrawRectangle(pen, 2.0F, 6.5F, 16.0F, 7.5F)
                            g.DrawLine(pen, 4.5F, 9.0F, 5.8F, 9.0F)
                            g.DrawLine(pen, 7.5F, 9.0F, 8.8F, 9.0F)
                            g.DrawLine(pen, 10.5F, 9.0F, 11.8F, 9.0F)
                            g.DrawLine(pen, 13.5F, 9.0F, 14.8F, 9.0F)
                            g.DrawLine(pen, 6.5F, 11.5F, 13.5F, 11.5F)
                    End Select
                End Using
            End Using
        End Using
        Return bmp
    End Function

End Module
