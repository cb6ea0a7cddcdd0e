' Stand-in for the TalBar barcode library (clsTalBarClass), which can't be had here. It draws the
' PDF417 (2D) and Code 39 (1D) barcodes through ZXing.Net, with only the members EFAST calls.
' Lengths are in 1/10000 inch, bars at least 3 dots wide; the device is taken at 300 dpi, as EFAST
' lays out its pages.
Imports System.Drawing
Imports ZXing

Namespace TalBar
    Public Class clsTalBarClass
        Public Enum cfObject
            Bmp_Image = 2
        End Enum
        Public Enum cfPreference
            Human_Readable = &H8000
            Import_Image = &H10000
            Use_Background_Color_Attribute = &H100
            Insert_Bearbars = &H200
        End Enum

        Private Const InvalidMsgLen As Integer = 2
        Private Const MissingFileName As Integer = 16
        Private Const UnableToCreateMetafile As Integer = 17
        Private Const InvalidDeviceContext As Integer = 18
        Private Const FileOutput As Integer = 1

        Public BarWidthReduction, PDFPctOverhead, BGColor As Integer
        Public PDFMaxRows As Integer = 30, PDFMaxCols As Integer = 30, PDFSecurityLevel As Integer = 5
        Public PDFModuleWidth As Integer = 67, NarrowBarWidth As Integer = 67, NarrowToWideRatio As Integer = 30
        Public BarCodeHeight As Integer = 2500, FontSize As Integer = 10
        Public HorizontalDPI As Integer = 300, VerticalDPI As Integer = 300
        Public Fontname As String = "Arial"
        Public OutputFilename As String = "", MessageBuffer As String = "", MessageBuffer2D As String = ""
        Public OutputOption As Integer
        Public OutputHDC As Long
        Public Preferences As Integer
        Public XPosInInches, YPosInInches As Double

        Private Shared Function Pixels(ByVal length As Integer, ByVal dpi As Integer) As Integer
            Return Math.Max(3, CInt(Math.Round(length * dpi / 10000.0)))
        End Function

        Public Function Print_2DBarcode() As Integer
            Dim text As String = MessageBuffer2D.TrimEnd(Chr(0))
            If text.Length = 0 Then Return InvalidMsgLen
            Dim module2D As Integer = Pixels(PDFModuleWidth, HorizontalDPI)
            ' Rows, columns and security level shape the symbol as long as the text fits them;
            ' otherwise the level is lowered and then the size limits dropped.
            For Each limited As Boolean In {True, False}
                For level As Integer = Math.Min(PDFSecurityLevel, 8) To 0 Step -1
                    Dim options As New PDF417.PDF417EncodingOptions With {.Margin = 0, .ErrorCorrection = CType(level, PDF417.Internal.PDF417ErrorCorrectionLevel)}
                    If limited Then options.Dimensions = New PDF417.Internal.Dimensions(1, PDFMaxCols, 3, PDFMaxRows)
                    Try
                        Dim writer As New BarcodeWriter With {.Format = BarcodeFormat.PDF_417, .Options = options}
                        Dim matrix As Common.BitMatrix = writer.Encode(text)
                        options.Width = matrix.Width * module2D
                        options.Height = matrix.Height * module2D
                        Return Output(writer.Write(text))
                    Catch ex As WriterException
                    End Try
                Next
            Next
            Return InvalidMsgLen
        End Function

        Public Function Print_Barcode() As Integer
            If MessageBuffer.Length = 0 Then Return InvalidMsgLen
            Dim writer As New BarcodeWriter With {.Format = BarcodeFormat.CODE_39}
            writer.Options.PureBarcode = (Preferences And cfPreference.Human_Readable) = 0
            writer.Options.Margin = 0
            Dim matrix As Common.BitMatrix = writer.Encode(MessageBuffer)
            writer.Options.Width = matrix.Width * Pixels(NarrowBarWidth, HorizontalDPI)
            writer.Options.Height = Pixels(BarCodeHeight, VerticalDPI)
            Return Output(writer.Write(MessageBuffer))
        End Function

        Public Function Print_Barcode_Ex() As String
            Return CStr(Print_Barcode())
        End Function

        ' Writes the barcode image to OutputFilename, or draws it at the position on the device
        ' context in OutputHDC.
        Private Function Output(ByVal image As Bitmap) As Integer
            Try
                If OutputOption = FileOutput Then
                    Dim fileName As String = OutputFilename.TrimEnd(Chr(0))
                    If fileName.Length = 0 Then Return MissingFileName
                    image.SetResolution(HorizontalDPI, VerticalDPI)
                    image.Save(fileName, Imaging.ImageFormat.Png)
                    Return 0
                End If
                If OutputHDC = 0 Then Return InvalidDeviceContext
                ' Disposing this Graphics, even by its finalizer, would end the page's surface, so
                ' it is left open.
                Dim g As Graphics = Graphics.FromHdc(New IntPtr(OutputHDC))
                GC.SuppressFinalize(g)
                g.PageUnit = GraphicsUnit.Document
                g.DrawImage(image, CSng(XPosInInches * 300), CSng(YPosInInches * 300), image.Width, image.Height)
                Return 0
            Catch ex As Exception
                Return UnableToCreateMetafile
            Finally
                image.Dispose()
            End Try
        End Function
    End Class
End Namespace
