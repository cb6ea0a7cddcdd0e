Imports System.Drawing
Imports EFAST
Imports Xunit
Imports ZXing
Imports Outcome = EFAST.EFASTPrint2006.ePrintJobOutcome

''' <summary>
''' Runs print-with-options jobs through the spooler with image saving on, then reads back the
''' single multi-page TIFF written under the filing's images folder. WithOptions sets the options
''' most tests share, and Frames copies each TIFF page into its own Bitmap. The tests compare the
''' outcome sequence, page sizes and resolution, the barcodes decoded from the pages, and the log
''' lines.
''' </summary>
Public Class ImageTests
    Private Shared Function WithOptions(ByVal print As Boolean, ByVal elf As EFASTPrint2006.eELF) As Filing
        Dim f As Filing = Filing.Sample()
        f.Job.ThePrintJobType = EFASTPrint2006.ePrintJobType.PrintWithOptions
        f.Job.ThePrintWithOptionsJobTypeSaveImages = True
        f.Job.ThePrintWithOptionsJobTypePrintImages = print
        f.Job.TheELFOption = elf
        Return f
    End Function

    ' The pages of the saved TIFF file.
    Private Shared Function Frames(ByVal f As Filing) As List(Of Bitmap)
        Dim result As New List(Of Bitmap)
        Using tiff As Image = Image.FromFile(f.Folder & "images/ACME.TIF")
            For i As Integer = 0 To tiff.GetFrameCount(Imaging.FrameDimension.Page) - 1
                tiff.SelectActiveFrame(Imaging.FrameDimension.Page, i)
                ' New Bitmap copies the selected frame, so the pages stay usable after the Using
                ' block closes the file.
                result.Add(New Bitmap(tiff))
            Next
        End Using
        Return result
    End Function

    <Fact>
    Public Sub SavesEachPageWithItsBarcodesInOneTiff()
        Dim f As Filing = WithOptions(False, EFASTPrint2006.eELF.NoELF)
        f.Job.LogPath = f.Folder & "log"
        f.Job.EnableLogging = True
        Spool(False, f)
        Assert.Equal({Outcome.InEFASTQueue, Outcome.FilingSaved, Outcome.FilingProcessed}, f.Outcomes.ToArray)
        Dim pages As List(Of Bitmap) = Frames(f)
        Assert.Equal(5, pages.Count)
        ' At the 300 dpi checked below, 2550 pixels is 8.5 inches, a portrait letter page; the
        ' 3300 pixels of the landscape test is 11 inches.
        Assert.Equal(2550, pages(0).Width)
        Using tiff As Image = Image.FromFile(f.Folder & "images/ACME.TIF")
            Assert.Equal(300, CInt(tiff.HorizontalResolution))
        End Using
        Dim codes As Dictionary(Of BarcodeFormat, String) = Decode(pages(0))
        Assert.Equal(f.Job.GetBarcodeString(0), codes(BarcodeFormat.PDF_417).TrimEnd(" "c))
        Assert.Equal("0206XX010W", codes(BarcodeFormat.CODE_39))
        Assert.Equal("0806XX010 ", Decode(pages(4))(BarcodeFormat.CODE_39))
        ' With logging on, each of the five saved pages writes one "Saved Image: " line.
        Assert.Equal(5, IO.File.ReadAllLines(f.Folder & "log/EFAST.Log").Count(Function(line) line.StartsWith("Saved Image: ")))
    End Sub

    <Fact>
    Public Sub TheLandscapeSystemPageIsSavedWhiteAcross()
        Dim f As New Filing
        f.Job.ThePrintJobType = EFASTPrint2006.ePrintJobType.PrintWithOptions
        f.Job.ThePrintWithOptionsJobTypeSaveImages = True
        f.Job.TheELFOption = EFASTPrint2006.eELF.NoELF
        f.AddPage(Pages.FormTypes.SystemForms, 2)
        Spool(False, f)
        Dim page As Bitmap = Frames(f)(0)
        Assert.Equal(3300, page.Width)
        ' At x = 3200 the pixel lies beyond a portrait page's 2550-pixel width, in the part only
        ' the landscape page has.
        Assert.Equal(Color.White.ToArgb, page.GetPixel(3200, 1200).ToArgb)
    End Sub

    <Fact>
    Public Sub SavingFollowedByTheElf()
        Dim f As Filing = WithOptions(False, EFASTPrint2006.eELF.CreateELF)
        Spool(False, f)
        ' With an ELF requested, FilingSavedNowELF takes the place of FilingSaved, and the FIL
        ' file is written after the images.
        Assert.Equal({Outcome.InEFASTQueue, Outcome.FilingSavedNowELF, Outcome.ELFFilingSaved, Outcome.FilingProcessed}, f.Outcomes.ToArray)
        Assert.Equal(5, Frames(f).Count)
        Assert.True(IO.File.Exists(f.Folder & "ACME.FIL"))
    End Sub

    <Fact>
    Public Sub PrintingAndSavingTogether()
        Dim f As Filing = WithOptions(True, EFASTPrint2006.eELF.NoELF)
        Dim pdf As String = Printed(1, Sub() Spool(False, f))(0)
        ' Printing comes first; SpooledNowSaving marks the switch to saving images.
        Assert.Equal({Outcome.InEFASTQueue, Outcome.PrintingStarted, Outcome.SpooledNowSaving, Outcome.FilingSaved, Outcome.FilingProcessed}, f.Outcomes.ToArray)
        Assert.Equal(5, PageCount(pdf))
        Assert.Equal(5, Frames(f).Count)
    End Sub
End Class
