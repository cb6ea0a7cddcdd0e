Imports EFAST
Imports Xunit
Imports ZXing
Imports Outcome = EFAST.EFASTPrint2006.ePrintJobOutcome

Public Class PrintTests
    Private Shared Function PrintOnly(ByVal Optional name As String = "ACME") As Filing
        Dim f As Filing = Filing.Sample(name)
        f.Job.ThePrintJobType = EFASTPrint2006.ePrintJobType.PrintOnly
        Return f
    End Function

    <Fact>
    Public Sub PrintsEveryPageWithItsFieldsWatermarksAndBarcodes()
        Dim f As Filing = PrintOnly()
        Dim pages As New List(Of Integer)
        AddHandler f.Job.PagePrinted, Sub(page) pages.Add(page)
        Dim pdf As String = Printed(1, Sub() Spool(False, f))(0)
        Assert.Equal({Outcome.InEFASTQueue, Outcome.PrintingStarted, Outcome.SpooledToPrinter}, f.Outcomes.ToArray)
        Assert.Equal({0, 1, 2, 3}, pages.ToArray)
        Assert.Equal(5, PageCount(pdf))
        Dim printedText As String = Text(pdf)
        For Each expected As String In {"01/01/2006", "12/31/2006", "001", "12-3456789", "ACME PLAN", "12345-0000", "1234.56",
                                        "07", "04", "2006", "1234567", "Y", "P", "00000", "ACME INSURANCE", "12", "5.5",
                                        "Not Certified", "THIS IS NOT A VALID EFAST FORM"}
            Assert.Contains(expected, printedText)
        Next
        Dim codes As Dictionary(Of BarcodeFormat, String) = Barcodes(pdf, 1)
        Assert.Equal(f.Job.GetBarcodeString(0), codes(BarcodeFormat.PDF_417).TrimEnd(" "c))
        Assert.Equal("0206XX010W", codes(BarcodeFormat.CODE_39))
        Assert.Equal("0806XX010 ", Barcodes(pdf, 5)(BarcodeFormat.CODE_39))
    End Sub
End Class
