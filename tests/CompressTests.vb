Imports EFAST
Imports Xunit
Imports ZXing
Imports Outcome = EFAST.EFASTPrint2006.ePrintJobOutcome

''' <summary>
''' Spools one print-only sample filing with compression and a separator page, then checks the
''' outcomes and that the PDF has six pages. Page 2 must carry the first form page's barcodes, with
''' trailing spaces trimmed from the PDF417 text, and page 6 the last page's barcodes.
''' </summary>
Public Class CompressTests
    <Fact>
    Public Sub PrintsEveryCompressedPageWithItsBarcodesAfterTheSeparator()
        Dim f As Filing = Filing.Sample()
        f.Job.ThePrintJobType = EFASTPrint2006.ePrintJobType.PrintOnly
        f.Job.ThePrintSeparatorPage = True
        f.Job.TheEIN = "12-3456789"
        Dim pdf As String = Printed(1, Sub() Spool(True, f))(0)
        Assert.Equal({Outcome.InEFASTQueue, Outcome.PrintingStarted, Outcome.SpooledToPrinter}, f.Outcomes.ToArray)
        Assert.Equal(6, PageCount(pdf))
        Dim codes As Dictionary(Of BarcodeFormat, String) = Barcodes(pdf, 2)
        Assert.Equal(f.Job.GetBarcodeString(0), codes(BarcodeFormat.PDF_417).TrimEnd(" "c))
        Assert.Equal("0206XX010W", codes(BarcodeFormat.CODE_39))
        Assert.Equal("0806XX010 ", Barcodes(pdf, 6)(BarcodeFormat.CODE_39))
    End Sub
End Class
