Imports EFAST
Imports Xunit
Imports ZXing
Imports Outcome = EFAST.EFASTPrint2006.ePrintJobOutcome

''' <summary>
''' Spools print-only sample filings and checks the printed PDF: the outcome sequence, page count,
''' formatted field text, watermarks and barcodes. It also covers the separator page, draft message
''' placement, printer and tray errors, landscape system forms, printing to a file and the form
''' image cache. Positions are read from the PDF in points. The comments convert document units at
''' 0.24 point each, matching 300 units per inch, so 2370 units is 568.8 points.
''' </summary>
Public Class PrintTests
    Private Shared Function PrintOnly(ByVal Optional name As String = "ACME") As Filing
        Dim f As Filing = Filing.Sample(name)
        f.Job.ThePrintJobType = EFASTPrint2006.ePrintJobType.PrintOnly
        Return f
    End Function

    <Fact>
    Public Sub PrintsEveryPageWithItsFieldsWatermarksAndBarcodes()
        Dim f As Filing = PrintOnly()
        f.Job.LogPath = f.Folder & "log"
        f.Job.EnableLogging = True
        Dim pages As New List(Of Integer)
        ' Only four PagePrinted events are expected, for pages 0 to 3, although the PDF has five
        ' pages.
        AddHandler f.Job.PagePrinted, Sub(page) pages.Add(page)
        Dim pdf As String = Printed(1, Sub() Spool(False, f))(0)
        Assert.Equal({Outcome.InEFASTQueue, Outcome.PrintingStarted, Outcome.SpooledToPrinter}, f.Outcomes.ToArray)
        Assert.Equal({0, 1, 2, 3}, pages.ToArray)
        Assert.Equal(5, PageCount(pdf))
        Dim printedText As String = Text(pdf)
        ' Each string is a sample value as it prints: "20060101" as "01/01/2006", ZIP "12345" as
        ' "12345-0000", "123456" as "1234.56", rate "55" as "5.5", plan number "1" as "001", and
        ' date parts "7" and "4" as "07" and "04".
        For Each expected As String In {"01/01/2006", "12/31/2006", "001", "12-3456789", "ACME PLAN", "12345-0000", "1234.56",
                                        "07", "04", "2006", "1234567", "Y", "P", "00000", "ACME INSURANCE", "12", "5.5",
                                        "Not Certified", "THIS IS NOT A VALID EFAST FORM"}
            Assert.Contains(expected, printedText)
        Next
        Dim codes As Dictionary(Of BarcodeFormat, String) = Barcodes(pdf, 1)
        Assert.Equal(f.Job.GetBarcodeString(0), codes(BarcodeFormat.PDF_417).TrimEnd(" "c))
        Assert.Equal("0206XX010W", codes(BarcodeFormat.CODE_39))
        Assert.Equal("0806XX010 ", Barcodes(pdf, 5)(BarcodeFormat.CODE_39))
        Assert.Equal(5, IO.File.ReadAllLines(f.Folder & "log/EFAST.Log").Count(Function(line) line.StartsWith("Printed Image: ")))
    End Sub

    <Fact>
    Public Sub PrintsTheSeparatorPageFirst()
        Dim f As Filing = PrintOnly()
        ' The separator page is built from TheEIN, ThePlanNumber and ThePlanName and prints first,
        ' so the five form pages move to pages 2 to 6.
        f.Job.ThePrintSeparatorPage = True
        f.Job.TheEIN = "12-3456789"
        f.Job.ThePlanNumber = "001"
        f.Job.ThePlanName = "ACME PLAN"
        Dim pdf As String = Printed(1, Sub() Spool(False, f))(0)
        Assert.Equal(6, PageCount(pdf))
        Dim separator As String = Text(pdf, 1)
        For Each expected As String In {"Filing Separator Page", "EIN:", "12-3456789", "PN:", "001", "Plan", "ACME PLAN"}
            Assert.Contains(expected, separator)
        Next
        Assert.Contains("Not Certified", Text(pdf, 2))
    End Sub

    <Fact>
    Public Sub ADraftMessagePrintsInPlaceOfTheBarcodes()
        Dim f As Filing = PrintOnly()
        f.Job.DraftMessage = "DRAFT COPY"
        f.Job.DraftAlignment = DraftAlignmentValues.RightJustify
        f.Job.DraftFontName = "Courier New"
        f.Job.DraftFontSize = 20
        Dim pdf As String = Printed(1, Sub() Spool(False, f))(0)
        ' With a draft message set, no barcode can be decoded from the page.
        Assert.Empty(Barcodes(pdf, 1))
        Dim copy() As Double = Words(pdf, 1).First(Function(w) w.Key = "COPY").Value
        ' The draft box ends 2370 document units in: 568.8 points.
        Assert.InRange(copy(2), 560, 570)
        Assert.InRange(copy(3) - copy(1), 17, 26)
    End Sub

    <Theory>
    <InlineData("NoSuchPrinter", "", Outcome.InvalidPrinterSettings, 10006)>
    <InlineData("", "Tray 9", Outcome.PaperSourceNotFound, 10008)>
    Public Sub AnInvalidPrinterOrTrayPrintsNothing(ByVal printerName As String, ByVal tray As String, ByVal outcome As Outcome, ByVal message As Integer)
        Dim f As Filing = PrintOnly()
        f.Job.PrinterName = printerName
        f.Job.PrinterTray = tray
        Spool(False, f)
        ' The printer or tray error comes in place of PrintingStarted and is followed by
        ' PrinterIsNotValid, so nothing prints.
        Assert.Equal({Outcome.InEFASTQueue, outcome, Outcome.PrinterIsNotValid}, f.Outcomes.ToArray)
        Assert.Contains(message, f.Messages)
    End Sub

    <Fact>
    Public Sub SystemFormPageTwoIsLaidOutLandscapeOnEachPagesTray()
        Dim f As New Filing
        f.Job.ThePrintJobType = EFASTPrint2006.ePrintJobType.PrintOnly
        f.Job.PrinterTray = "UsePageByPagePaperSource"
        For page As Short = 1 To 2
            Dim p As Page = f.AddPage(Pages.FormTypes.SystemForms, page)
            p.Fields(f.Job.TheEFAST_DS)(If(page = 1, "SYS-MESSAGE-TEXT", "SYS-REPORT-TEXT")).Value = "FIRST LINE" & vbCrLf & "SECOND LINE"
            ' Tray 9 made the whole job fail in the test above, yet as a per-page tray under
            ' UsePageByPagePaperSource the job still spools.
            p.PrinterTray = "Tray 9"
            p.PageFooter = "FOOTER"
        Next
        Dim pdf As String = Printed(1, Sub() Spool(False, f))(0)
        Assert.Contains(Outcome.SpooledToPrinter, f.Outcomes)
        Dim lines() As String = Text(pdf, 1).Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Trim).ToArray
        ' The CR LF inside the value must place SECOND LINE on the line right after FIRST LINE.
        Assert.Equal(Array.IndexOf(lines, "FIRST LINE") + 1, Array.IndexOf(lines, "SECOND LINE"))
        ' The footer stands 3120 document units down a portrait page (748.8 points), 2250 down a
        ' landscape one (540 points).
        Assert.InRange(Words(pdf, 1).First(Function(w) w.Key = "FOOTER").Value(1), 745, 760)
        Assert.InRange(Words(pdf, 2).First(Function(w) w.Key = "FOOTER").Value(1), 536, 552)
    End Sub

    <Theory>
    <InlineData("Return")>
    <InlineData("Escape")>
    Public Sub PrintingToAFileAsksTheUser(ByVal key As String)
        Dim f As Filing = PrintOnly()
        f.Job.OutputFilename = f.Folder & "filing.ps"
        f.Job.DraftMessage = "DRAFT COPY"
        ' An external program waits for the window titled Print, which printing to a file opens,
        ' and sends it the key: Return accepts and Escape cancels.
        Using user As Process = Process.Start("xdotool", "search --sync --name ^Print$ key --window %1 " & key)
            Spool(False, f)
            user.WaitForExit()
        End Using
        If key = "Return" Then
            Assert.Equal({Outcome.InEFASTQueue, Outcome.PrintingStarted, Outcome.SpooledToPrinter}, f.Outcomes.ToArray)
            Dim postScript As String = IO.File.ReadAllText(f.Folder & "filing.ps")
            Assert.StartsWith("%!PS", postScript)
            Assert.Contains("%%Pages: 5", postScript)
            ' The PostScript output is turned into a PDF so that the draft text can be read back.
            Run("ps2pdf", f.Folder & "filing.ps " & f.Folder & "filing.pdf")
            Assert.Contains("DRAFT COPY", Text(f.Folder & "filing.pdf", 1))
        Else
            Assert.Equal({Outcome.InEFASTQueue, Outcome.PrintingStarted, Outcome.PrintJobCancelledByUser}, f.Outcomes.ToArray)
            Assert.False(IO.File.Exists(f.Folder & "filing.ps"))
        End If
    End Sub

    ' Runs in an application domain of its own, whose form image cache starts empty.
    Public Class FormImageProbe
        Inherits MarshalByRefObject
        Public Function Run() As Boolean()
            Dim f As Filing = PrintOnly()
            ' The cache in this domain starts empty, so this call is expected to return False;
            ' after the print it is expected to return True.
            Dim before As Boolean = f.Job.DisposeAllFormImages_
            Spool(False, f)
            Dim disposed As Boolean = f.Job.DisposeAllFormImages_
            Dim saved As Filing = Filing.Sample()
            saved.Job.ThePrintJobType = EFASTPrint2006.ePrintJobType.PrintWithOptions
            saved.Job.ThePrintWithOptionsJobTypeSaveImages = True
            saved.Job.TheELFOption = EFASTPrint2006.eELF.NoELF
            ' After the images were disposed, this saving run must load them again to reach
            ' FilingSaved.
            Spool(False, saved)
            Return {before, disposed, saved.Outcomes.Contains(Outcome.FilingSaved)}
        End Function
    End Class

    <Fact>
    Public Sub FormImagesAreCachedFromTheResourceFileAndLoadedAgainOnceDisposed()
        ' A fresh domain ensures that images cached by earlier tests in this process cannot change
        ' the first result.
        Assert.Equal({False, True, True}, InOwnDomain(Function(probe As FormImageProbe) probe.Run()))
    End Sub
End Class
