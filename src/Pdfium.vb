Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

''' <summary>
''' Only the PDFium calls the viewer uses. PDFium is not thread-safe: call it from the UI thread.
''' </summary>
Module Pdfium
    <DllImport("pdfium")> Private Sub FPDF_InitLibrary()
    End Sub
    <DllImport("pdfium")> Private Function FPDF_LoadDocument(path As String, password As String) As IntPtr
    End Function
    <DllImport("pdfium")> Public Sub FPDF_CloseDocument(doc As IntPtr)
    End Sub
    <DllImport("pdfium")> Public Function FPDF_GetPageCount(doc As IntPtr) As Integer
    End Function
    <DllImport("pdfium")> Public Function FPDF_GetPageSizeByIndex(doc As IntPtr, index As Integer, ByRef width As Double, ByRef height As Double) As Integer
    End Function
    <DllImport("pdfium")> Private Function FPDF_LoadPage(doc As IntPtr, index As Integer) As IntPtr
    End Function
    <DllImport("pdfium")> Private Sub FPDF_ClosePage(page As IntPtr)
    End Sub
    <DllImport("pdfium")> Private Function FPDFBitmap_CreateEx(width As Integer, height As Integer, format As Integer, buffer As IntPtr, stride As Integer) As IntPtr
    End Function
    <DllImport("pdfium")> Private Sub FPDFBitmap_Destroy(bitmap As IntPtr)
    End Sub
    <DllImport("pdfium")> Private Sub FPDF_RenderPageBitmap(bitmap As IntPtr, page As IntPtr, x As Integer, y As Integer, width As Integer, height As Integer, rotate As Integer, flags As Integer)
    End Sub

    ''' <summary>
    ''' Set after the first FPDF_InitLibrary, so the library is initialised once, on the first Open.
    ''' </summary>
    Private _initialized As Boolean = False

    Public Function Open(file As String) As IntPtr
        If Not _initialized Then FPDF_InitLibrary() : _initialized = True
        ' No password is passed, so a protected file fails the same way as an unreadable one.
        Dim doc As IntPtr = FPDF_LoadDocument(file, Nothing)
        ' A null handle becomes an IOException carrying the path, raised before the caller has
        ' changed any state.
        If doc = IntPtr.Zero Then Throw New IO.IOException("无法打开 PDF 文件：" & file)
        Return doc
    End Function

    ''' <summary>
    ''' Renders the page on white into a width x height bitmap; rotate counts quarter turns clockwise.
    ''' </summary>
    Public Function Render(doc As IntPtr, index As Integer, width As Integer, height As Integer, rotate As Integer) As Bitmap
        ' Sizes below 1 are raised to 1, so a zero-size request still yields a valid bitmap.
        Dim bmp As New Bitmap(Math.Max(1, width), Math.Max(1, height), PixelFormat.Format32bppArgb)
        ' The white fill becomes the page background, and PDFium draws the page over it.
        Using g As Graphics = Graphics.FromImage(bmp) : g.Clear(Color.White) : End Using
        ' Locked so that PDFium writes straight into the bitmap's own pixels through Scan0 and
        ' Stride.
        Dim data As BitmapData = bmp.LockBits(New Rectangle(Point.Empty, bmp.Size), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
        Dim page As IntPtr = FPDF_LoadPage(doc, index)
        ' 4 = BGRA, the layout of a 32bpp ARGB bitmap; flag 1 draws annotations.
        Dim pb As IntPtr = FPDFBitmap_CreateEx(bmp.Width, bmp.Height, 4, data.Scan0, data.Stride)
        ' Drawn at 0,0 across the whole bitmap, so the page is scaled to exactly width×height.
        FPDF_RenderPageBitmap(pb, page, 0, 0, bmp.Width, bmp.Height, rotate, 1)
        ' The native bitmap and page are released while the pixel buffer they point into is still
        ' locked.
        FPDFBitmap_Destroy(pb)
        FPDF_ClosePage(page)
        bmp.UnlockBits(data)
        Return bmp
    End Function
End Module
