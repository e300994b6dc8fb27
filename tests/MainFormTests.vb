''' <summary>
''' Drives MainForm end to end through toolbar commands, keys and dialogs against a temporary
''' three-page PDF named three.pdf. The checks cover the page label, title, window and picture
''' sizes, and the files on disk. Each test builds a form with Start, with or without a path, and
''' disposes it through Using. When a command opens a dialog, OnDialog is called before Click so the
''' answer is ready in advance. Expected sizes rest on a 300×400-point page at 96 DPI and the
''' default, largest UI size.
''' </summary>
Public Class MainFormTests

    <Fact>
    Sub StartOpensFirstPageFitted()
        Using f As MainForm = Start(TempPdf())
            Assert.Equal("1 / 3", f._lblPage.Text)
            Assert.Equal("three.pdf - SyveRa", f.Text)
            Assert.Equal(New Size(1000, 700), f.Size)
            ' Fit on a portrait page in a landscape view fills the view height.
            Assert.Equal(f._view.Height, f._pic.Height)
            Assert.NotNull(f._bar.Items("gear").Image)
        End Using
    End Sub

    <Fact>
    Sub OpenButtonOpensChosenFile()
        Dim file As String = TempPdf()
        Using f As MainForm = Start()
            ' A form started without a file shows the empty label.
            Assert.Equal("0 / 0", f._lblPage.Text)
            OnDialog(Sub(d) ChooseFile(d, file))
            Click(f, "open")
            Assert.Equal("1 / 3", f._lblPage.Text)
        End Using
    End Sub

    <Fact>
    Sub ButtonsAndKeysTurnPages()
        Using f As MainForm = Start(TempPdf())
            ' Each step pairs a command with the expected page. Prev on page 1 and next on page 3
            ' stay where they are.
            For Each stepTo In {"prev:1", "next:2", "last:3", "next:3", "prev:2", "first:1"}
                Click(f, stepTo.Split(":"c)(0))
                Assert.Equal(stepTo.Split(":"c)(1) & " / 3", f._lblPage.Text)
            Next
            ' Starting on page 1, End, Left, PageUp, Right, PageDown and Home visit pages 3, 2, 1,
            ' 2, 3 and then 1.
            For Each k In {Keys.End, Keys.Left, Keys.PageUp, Keys.Right, Keys.PageDown, Keys.Home}
                Assert.True(f.HandleKey(k))
            Next
            Assert.Equal("1 / 3", f._lblPage.Text)
            Assert.False(f.HandleKey(Keys.A))
        End Using
    End Sub

    <Fact>
    Sub ZoomFitActualDefaultAndRenderCap()
        Using f As MainForm = Start(TempPdf())
            ' 300×400 points at 96 DPI is 400×533 pixels after rounding.
            Dim actual As New Size(CInt(300 * 96 / 72), CInt(400 * 96 / 72))
            Click(f, "actual")
            Assert.Equal(actual, f._pic.Size)
            Assert.Equal(actual, f._pic.Image.Size)
            ' With a cap of 1, the fitted box grows to the view height while the bitmap stays at
            ' actual size.
            AppConfig.RenderCap = 1
            Click(f, "fit")
            Assert.Equal(f._view.Height, f._pic.Height)
            Assert.Equal(actual, f._pic.Image.Size)
            AppConfig.DefaultZoom = "actual"
            ' The default zoom takes effect at the next open.
            f.OpenFile(TempPdf())
            Assert.Equal(actual, f._pic.Size)
        End Using
    End Sub

    <Fact>
    Sub RotationTurnsTheView()
        Using f As MainForm = Start(TempPdf())
            Click(f, "rotcw")
            ' One clockwise turn makes the page landscape, and fit then fills the view height.
            Assert.True(f._pic.Width > f._pic.Height)
            Assert.Equal(f._view.Height, f._pic.Height)
            Click(f, "rotccw")
            Assert.True(f._pic.Width < f._pic.Height)
        End Using
    End Sub

    <Fact>
    Sub FullScreenHidesAndBringsBackTheToolbar()
        Using f As MainForm = Start(TempPdf())
            Click(f, "full")
            Assert.False(f._bar.Visible)
            Assert.Equal(FormBorderStyle.None, f.FormBorderStyle)
            ' Row 300 is far below the top edge, while row 0 lies inside the 4-pixel band.
            Cursor.Position = f.PointToScreen(New Point(100, 300))
            f.View_MouseMove(f._view, Nothing)
            Assert.False(f._bar.Visible)
            Cursor.Position = f.PointToScreen(New Point(100, 0))
            f.View_MouseMove(f._view, Nothing)
            Assert.True(f._bar.Visible)
            ' Raises mouse leave on the bar through reflection; in full screen the bar then hides
            ' again.
            GetType(Control).GetMethod("OnMouseLeave", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f._bar, {EventArgs.Empty})
            Assert.False(f._bar.Visible)
            ' Esc leaves full screen and restores the 1000×700 window. A second Esc is not taken.
            Assert.True(f.HandleKey(Keys.Escape))
            Assert.True(f._bar.Visible)
            Assert.Equal(New Size(1000, 700), f.Size)
            Assert.False(f.HandleKey(Keys.Escape))
        End Using
    End Sub

    <Fact>
    Sub FileThatIsNoPdfThrowsAndKeepsTheDocument()
        ' Named .pdf but holding plain text, so PDFium cannot load it.
        Dim bad As String = Path.ChangeExtension(TempPdf(), ".txt.pdf")
        IO.File.WriteAllText(bad, "not a pdf")
        Using f As MainForm = Start(TempPdf())
            Click(f, "next")
            Assert.Throws(Of IOException)(Sub() f.OpenFile(bad))
            ' The open document and its page survive the failed open.
            Assert.Equal("2 / 3", f._lblPage.Text)
            Assert.Equal("three.pdf - SyveRa", f.Text)
        End Using
    End Sub

    <Fact>
    Sub GridShowsThumbnailsAndChoosingOneShowsThatPage()
        Using f As MainForm = Start(TempPdf())
            Click(f, "grid")
            Assert.True(f._grid.Visible)
            Assert.Equal(3, f._grid.Items.Count)
            ' In the grid, arrow keys are left to the list.
            Assert.False(f.HandleKey(Keys.Right))
            f._grid.Items(2).Selected = True
            ' Activates the selected third thumbnail through reflection, which closes the grid on
            ' page 3.
            GetType(ListView).GetMethod("OnItemActivate", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f._grid, {EventArgs.Empty})
            Assert.False(f._grid.Visible)
            Assert.Equal("3 / 3", f._lblPage.Text)
            Click(f, "grid")
            ' Esc leaves the grid and returns to the page view.
            Assert.True(f.HandleKey(Keys.Escape))
            Assert.True(f._view.Visible)
        End Using
    End Sub

    <Fact>
    Sub CopyAndCopyToCopyTheFile()
        Dim file As String = TempPdf()
        Dim target As String = Path.Combine(Path.GetDirectoryName(TempPdf()), "copy.pdf")
        Using f As MainForm = Start(file)
            Click(f, "copy")
            ' The file itself, not its contents, is on the clipboard.
            Assert.Equal(file, Clipboard.GetFileDropList()(0))
            OnDialog(Sub(d) ChooseFile(d, target))
            Click(f, "copyto")
            Assert.Equal(IO.File.ReadAllBytes(file), IO.File.ReadAllBytes(target))
        End Using
    End Sub

    <Fact>
    Sub PrintHandsEveryPageToThePrinter()
        Using f As MainForm = Start(TempPdf())
            Dim doc As Printing.PrintDocument = f.MakePrintDocument()
            ' A preview controller collects the pages without a printer.
            Dim preview As New Printing.PreviewPrintController()
            doc.PrintController = preview
            doc.Print()
            Assert.Equal(3, preview.GetPreviewPageInfo().Length)
        End Using
    End Sub

    <Fact>
    Sub DeleteAsksFirst()
        Dim file As String = TempPdf()
        Using f As MainForm = Start(file)
            ' No keeps the file. Yes deletes it and empties the view.
            OnDialog(Sub(d) d.DialogResult = DialogResult.No)
            Click(f, "delete")
            Assert.True(IO.File.Exists(file))
            OnDialog(Sub(d) d.DialogResult = DialogResult.Yes)
            Click(f, "delete")
            Assert.False(IO.File.Exists(file))
            Assert.Equal("0 / 0", f._lblPage.Text)
        End Using
    End Sub

    <Fact>
    Sub RenameMovesTheFileAndKeepsThePage()
        Dim file As String = TempPdf()
        Dim renamed As String = Path.Combine(Path.GetDirectoryName(file), "renamed.pdf")
        Using f As MainForm = Start(file)
            Click(f, "next")
            ' An empty name and the unchanged name both leave the file; only the third answer
            ' moves it.
            For Each answer In {"", "three.pdf", "renamed.pdf"}
                OnDialog(Sub(d)
                             Find(Of TextBox)(d).Text = answer
                             DirectCast(d.AcceptButton, Button).PerformClick()
                         End Sub)
                Click(f, "rename")
                Assert.Equal(answer <> "renamed.pdf", IO.File.Exists(file))
            Next
            Assert.True(IO.File.Exists(renamed))
            Assert.Equal("renamed.pdf - SyveRa", f.Text)
            ' The second page, shown before the rename, is kept.
            Assert.Equal("2 / 3", f._lblPage.Text)
        End Using
    End Sub

    <Fact>
    Sub InfoTellsTheFileFacts()
        Dim file As String = TempPdf()
        Using f As MainForm = Start(file)
            Dim text As String = f.InfoText()
            Assert.Contains("three.pdf", text)
            Assert.Contains(Path.GetDirectoryName(file), text)
            Assert.Contains(New FileInfo(file).Length.ToString("N0") & " 字节", text)
            Assert.Contains("页数：3", text)
            ' 300×400 points expressed in millimetres.
            Assert.Contains("105.8 × 141.1 mm", text)
        End Using
    End Sub
End Class
