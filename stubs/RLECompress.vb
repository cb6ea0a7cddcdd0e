' Stand-in for RLECOMPRESSLib.Compress, an outside COM library that run-length encodes page
' bitmaps and sends them to a printer. It prints for real through System.Drawing.Printing on the
' printer named, with only the members EFAST calls: each page is held as a bitmap whose device
' context (HDC) the caller can draw on until EndPage, and EndDocumentPrinting prints them.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.IO

Namespace RLECOMPRESSLib
    Public Class Compress
        Public PrintJobName As String = ""
        Public HDC As Long
        Public FromHandleSucceeded As Boolean
        Private myPrinter As String
        Private myPages As New List(Of Bitmap)
        Private myLandscapes As New List(Of Boolean)
        Private myTrays As New List(Of Integer)
        Private myPageGraphics As Graphics

        Public Sub StartPrintDocumentNonDefault(ByVal printerName As String, ByVal left As Integer, ByVal top As Integer)
            myPrinter = printerName
            myPages.Clear()
            myLandscapes.Clear()
            myTrays.Clear()
        End Sub

        Private Function FromHandle(ByVal bitmapHandle As Long) As Bitmap
            FromHandleSucceeded = False
            Dim image As Bitmap = Image.FromHbitmap(New IntPtr(bitmapHandle))
            FromHandleSucceeded = True
            Return image
        End Function

        ' Starts a page with the bitmap behind the handle; landscape is 1 for a turned page and
        ' tray a PaperSourceKind.
        Public Sub RLECompressAndPrint(ByVal bitmapHandle As Long, ByVal landscape As Integer, ByVal tray As Integer)
            myPages.Add(FromHandle(bitmapHandle))
            myLandscapes.Add(landscape = 1)
            myTrays.Add(tray)
            myPageGraphics = Graphics.FromImage(myPages(myPages.Count - 1))
            HDC = myPageGraphics.GetHdc().ToInt64
        End Sub

        Public Sub EndPage()
            If myPageGraphics Is Nothing Then Return
            myPageGraphics.ReleaseHdc(New IntPtr(HDC))
            myPageGraphics.Dispose()
            myPageGraphics = Nothing
            HDC = 0
        End Sub

        Public Sub EndDocumentPrinting()
            EndPage()
            If myPages.Count = 0 Then Return
            Dim index As Integer = 0
            Using document As New PrintDocument
                document.PrinterSettings.PrinterName = myPrinter
                document.DocumentName = PrintJobName
                document.PrintController = New StandardPrintController
                AddHandler document.QueryPageSettings,
                    Sub(sender As Object, e As QueryPageSettingsEventArgs)
                        e.PageSettings.Landscape = myLandscapes(index)
                        For Each source As PaperSource In document.PrinterSettings.PaperSources
                            If source.Kind = myTrays(index) Then e.PageSettings.PaperSource = source
                        Next
                    End Sub
                AddHandler document.PrintPage,
                    Sub(sender As Object, e As PrintPageEventArgs)
                        e.Graphics.DrawImage(myPages(index), e.PageBounds)
                        index += 1
                        e.HasMorePages = index < myPages.Count
                    End Sub
                document.Print()
            End Using
            For Each page As Bitmap In myPages
                page.Dispose()
            Next
            myPages.Clear()
        End Sub

        ' Writes the bitmap behind the handle as an 8-bit grey, BI_RLE8 compressed .bmp file.
        Public Sub RLECompressOnly(ByVal bitmapHandle As Long, ByVal fileName As String)
            Using image As Bitmap = FromHandle(bitmapHandle)
                Dim w As Integer = image.Width, h As Integer = image.Height
                Dim data As Imaging.BitmapData = image.LockBits(New Rectangle(0, 0, w, h), Imaging.ImageLockMode.ReadOnly, Imaging.PixelFormat.Format24bppRgb)
                Dim pixels(data.Stride * h - 1) As Byte
                Runtime.InteropServices.Marshal.Copy(data.Scan0, pixels, 0, pixels.Length)
                image.UnlockBits(data)
                Dim runs As New MemoryStream
                For y As Integer = h - 1 To 0 Step -1
                    Dim x As Integer = 0
                    While x < w
                        Dim level As Byte = Grey(pixels, y * data.Stride + x * 3)
                        Dim count As Integer = 1
                        While x + count < w AndAlso count < 255 AndAlso Grey(pixels, y * data.Stride + (x + count) * 3) = level
                            count += 1
                        End While
                        runs.WriteByte(CByte(count))
                        runs.WriteByte(level)
                        x += count
                    End While
                    runs.WriteByte(0) : runs.WriteByte(0)
                Next
                runs.WriteByte(0) : runs.WriteByte(1)
                Using writer As New BinaryWriter(File.Create(fileName))
                    Dim offset As Integer = 14 + 40 + 256 * 4
                    writer.Write("BM".ToCharArray)
                    writer.Write(CInt(offset + runs.Length)) : writer.Write(0) : writer.Write(offset)
                    writer.Write(40) : writer.Write(w) : writer.Write(h) : writer.Write(CShort(1)) : writer.Write(CShort(8))
                    writer.Write(1) : writer.Write(CInt(runs.Length)) : writer.Write(11811) : writer.Write(11811)
                    writer.Write(256) : writer.Write(0)
                    For i As Integer = 0 To 255
                        writer.Write(CByte(i)) : writer.Write(CByte(i)) : writer.Write(CByte(i)) : writer.Write(CByte(0))
                    Next
                    writer.Write(runs.ToArray)
                End Using
            End Using
        End Sub

        Private Shared Function Grey(ByVal pixels() As Byte, ByVal i As Integer) As Byte
            Return CByte((pixels(i) * 114 + pixels(i + 1) * 587 + pixels(i + 2) * 299) \ 1000)
        End Function
    End Class
End Namespace
