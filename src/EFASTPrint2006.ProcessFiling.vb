Option Explicit On 

Imports System
Imports System.Management
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports System.Security.AccessControl

Imports Microsoft.Win32
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Imports EFASTPrint2006LIC.EFASTPrint2006LIC.LIC


Partial Public NotInheritable Class EFASTPrint2006

    ''Global Variables

    'This Variable would be used by FilingToPrint_NoCompression and it would initial it as New object of RLE COM dll

    'Global Variables

    ''PRINTER DOTMATRIX VARIABLES
    ' CHFIX T103372.  Added a couple of global to get around passing the printer name a to a static library function.
    ' CHFIX T103372.  End

    ''EFAST Subs

    ''Imaging and Compression Varibales


    ''' <summary>
    ''' Process filing with options for printing, saving, creating / appending ELF. Raises events to report
    ''' processing status.
    ''' </summary>
    ''' <param name="CompressImage">Use RLE compression on image.</param>
    ''' <param name="theJobNumber">Caller's print job number.</param>
    ''' <param name="thePrintJobName">Caller's print job name.</param>
    ''' <param name="PrintFiling">Print to printer option.</param>
    ''' <param name="CreateELF">ELF creation option.</param>
    ''' <param name="SaveImage">Save to file system option.</param>
    Friend Sub ProcessFiling(ByVal CompressImage As Boolean, ByVal theJobNumber As Integer, _
                ByVal thePrintJobName As String, _
                ByVal PrintFiling As Boolean, _
                ByVal CreateELF As eELF, _
                ByVal SaveImage As Boolean)
        Try

            ' pre-condition - we must have a valid ELF option.
            ' there is another combination we can reach which is that we're
            ' only saving to the file system.  that also must be handled.

            'Validate CreateELF must have a valid value.
            Select Case CreateELF
                ' NoELFOption is the only value rejected here. Every other value passes, but only
                ' CreateELF and AppendELF lead to ELF work below.
                Case eELF.NoELFOption
                    'CreateELF is not defined in enum eELF value. Report issue and exit.
                    RaiseProcessStatusEvent(theJobNumber.ToString(), thePrintJobName, "Unknown create elf option type.", Now.ToString(), ePrintJobOutcome.UnableToPrintFiling)
                    If DoTrace(TraceLevel.Warning) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TracePrintCom("Unknown create elf option type.", TraceLevel.Warning, sf.GetMethod().Name)
                    End If
                    Exit Sub
            End Select

            ' beyond this point we already know the createELF is not NoELFOPtion so take advantage of that.
            Dim bCreateELF As Boolean = ((CreateELF = eELF.CreateELF) Or (CreateELF = eELF.AppendELF))
            ' PrintFilingWithOpts reports its own failures through events and returns nothing, so
            ' the ELF step below runs even when printing or saving failed. With neither option
            ' set, only the ELF step runs.
            If (PrintFiling Or SaveImage) Then
                ' the print filing process with all these options; printing, saving to file system.
                PrintFilingWithOpts(bCreateELF, theJobNumber, thePrintJobName, CompressImage, PrintFiling, SaveImage)
                If DoTrace(TraceLevel.Info) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TracePrintCom("Printing filing with options. ELF processing to follow.", TraceLevel.Info, sf.GetMethod().Name)
                End If

            End If


            ' do elf processing? note: we assume if you asked for ELF they want to print too.
            Dim nCreateRetVal As Integer

            ' A nonzero return from CreateELF means failure. The method then exits before the
            ' FilingProcessed event, so the client gets only the failure event. The second
            ' argument selects append (True) or create (False).
            If (CreateELF = eELF.CreateELF) Then
                nCreateRetVal = Me.CreateELF(theJobNumber, False)
                If nCreateRetVal <> 0 Then
                    'Unable to create, ELF, nothing more for our ProcessFiling to do. We might want to raise a failure event
                    RaiseProcessStatusEvent(theJobNumber.ToString(), thePrintJobName, "Unable to create ELF", Now.ToString(), ePrintJobOutcome.UnableToProcessFiling)
                    If DoTrace(TraceLevel.Warning) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TracePrintCom("ELF creation failure.", TraceLevel.Warning, sf.GetMethod().Name)
                    End If
                    Exit Sub
                End If
            ElseIf (CreateELF = eELF.AppendELF) Then
                'Append to saved ELF image.
                nCreateRetVal = Me.CreateELF(theJobNumber, True)
                If nCreateRetVal <> 0 Then
                    'Unable to create, ELF, nothing more for our ProcessFiling to do. We might want to raise a failure event
                    RaiseProcessStatusEvent(theJobNumber.ToString(), thePrintJobName, "Unable to append ELF", Now.ToString(), ePrintJobOutcome.UnableToProcessFiling)
                    If DoTrace(TraceLevel.Warning) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TracePrintCom("ELF appending failure.", TraceLevel.Warning, sf.GetMethod().Name)
                    End If
                    Exit Sub
                End If
            End If

            ' made it!! let the client know.
            RaiseProcessStatusEvent(theJobNumber.ToString(), thePrintJobName, "", Now.ToString(), ePrintJobOutcome.FilingProcessed)
            If DoTrace(TraceLevel.Verbose) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("Competed processing filing", TraceLevel.Verbose, sf.GetMethod().Name)
            End If


        Catch ex As Exception
            ' Exceptions end here and are not rethrown. The failure event carries the exception
            ' message with an "Unable to ProcessFiling:" prefix.
            RaiseProcessStatusEvent(theJobNumber.ToString(), thePrintJobName, "Unable to ProcessFiling: " & ex.Message, Now.ToString(), ePrintJobOutcome.UnableToProcessFiling)
            If DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("Unable to ProcessFiling: " & ex.Message & ". Print job name: " & thePrintJobName, TraceLevel.Warning, sf.GetMethod().Name)
            End If
        End Try

    End Sub


    ''' <summary>
    ''' Create a print document object that is ready to print. 
    ''' </summary>
    ''' <param name="theJobNumber">Caller's print job number. used in status raise event only.</param>
    ''' <returns> a Boolean indicating success or failure</returns>
    ''' <remarks></remarks>
    Private Function SetUpForPrintingPaper(ByVal theJobNumber As Integer) As Boolean
        ' print document setup/initialization work. create the print document object that is ready to print.
        ' can be used by all the printing modes; with or without compression.

        're-factored this code out of the original PrintFiling_None_option

        'This is Doc s 3.1 doc from 6-07
        Dim myPS As PaperSource
        Dim myPR As Printing.PrinterResolution
        Dim myStatus As Boolean
        ' 7.2.0.0 - 7/4/08 - add timestamp to status events.
        Dim theTimeStamp As DateTime = Now


        ' A new PrintDocument is made on every call and replaces the previous one.
        ' StandardPrintController prints without the progress dialog that the default controller
        ' shows.
        myPD = New System.Drawing.Printing.PrintDocument
        myPD.PrintController = New System.Drawing.Printing.StandardPrintController

        ' Both handlers are attached to this new instance only, so each filing's handlers go away
        ' with its PrintDocument.
        AddHandler myPD.PrintPage, AddressOf PD_PrintImage
        AddHandler myPD.QueryPageSettings, AddressOf SetPrintPageSettings

        ' An empty or missing name selects the system default printer, and its name is written
        ' back to PrinterName for later traces and for myPrinter.
        If (Not (PrinterName Is Nothing)) AndAlso (StrComp(PrinterName, "") <> 0) Then
            ' Mono throws while loading the settings of a printer it does not know, after taking
            ' the name; IsValid below then reports it.
            Try
                myPD.PrinterSettings.PrinterName = PrinterName
            Catch ex As NullReferenceException
            End Try
            If myPD.PrinterSettings.IsValid = False Then
                ' 7.2.0.0 - 7/4/08 - add timestamp to status events.
                theTimeStamp = DateTime.Now
                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.InvalidPrinterSettings)
                RaiseMessage(CONST_ERROR_10006)
                If DoTrace(TraceLevel.Error) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TracePrintCom("Printer settings invalid. Printer name: " & PrinterName, TraceLevel.Error, sf.GetMethod().Name)
                End If
                ' Exit Function returns the Boolean default, False, so the caller treats this as a
                ' setup failure.
                Exit Function
            End If
        Else
            '//Get default Printer
            PrinterName = myPD.PrinterSettings.PrinterName
        End If

        ' CHFIX T103372.  Added a couple of global to get around passing the printer name a to a static library function.
        myPrinter = PrinterName
        ' CHFIX T103372.  End

        'Purpose of adding the below for Loop is to set the printer resolution correctly
        'This is required only for the Laser Printers
        For Each myPR In myPD.PrinterSettings.PrinterResolutions
            'If a resolution 300 available then pick that up
            'Otherwise It would default to the highest setting
            If (myPR.X > 300) And (myPR.X < myPD.PrinterSettings.DefaultPageSettings.PrinterResolution.X) Then
                myPD.PrinterSettings.DefaultPageSettings.PrinterResolution = myPR
            ElseIf (myPR.X = 300) Then
                myPD.PrinterSettings.DefaultPageSettings.PrinterResolution = myPR
                Exit For
            End If
        Next

        ' This check only reports. Unlike the one above, it does not return, so setup goes on and
        ' can still return True.
        If myPD.PrinterSettings.IsValid = False Then
            ' 7.2.0.0 - 7/4/08 - add timestamp to status events.
            theTimeStamp = DateTime.Now
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.InvalidPrinterSettings)
            If DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("Printer settings invalid (Second check). Printer name: " & PrinterName, TraceLevel.Error, sf.GetMethod().Name)
            End If
        End If

        ' An empty tray name leaves the printer's default paper source in place.
        If StrComp(PrinterTray, "") <> 0 Then
            ' The reserved tray name skips the fixed-tray lookup below. Nothing in this code
            ' resets the flag to False, so it stays set for later filings on this instance.
            If StrComp(PrinterTray, myUsePageByPagePaperSource) = 0 Then
                myIsUsePageByPagePaperSource = True
            End If

            If Not myIsUsePageByPagePaperSource Then
                myStatus = False
                For Each myPS In myPD.PrinterSettings.PaperSources
                    'Print first Tray
                    If StrComp(UCase(Trim(PrinterTray)), UCase(Trim(myPS.SourceName))) = 0 Then
                        myPD.PrinterSettings.DefaultPageSettings.PaperSource = myPS
                        myPD.DefaultPageSettings.PaperSource = myPS
                        myStatus = True
                        Exit For
                    End If
                Next

                If myStatus = False Then
                    ' 7.2.0.0 - 7/4/08 - add timestamp to status events.
                    theTimeStamp = DateTime.Now
                    RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.PaperSourceNotFound)
                    RaiseMessage(CONST_ERROR_10008)
                    ' 7.2.1.0 - (CR#21780) - add common info to error message 
                    If DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TracePrintCom("Printer settings invalid (Fifth check). Invalid paper source. Printer name: " & PrinterName, TraceLevel.Error, sf.GetMethod().Name)
                    End If
                    ' An unmatched tray is the only reason setup returns False here. The caller
                    ' then reports PrinterIsNotValid as well.
                    Return False
                End If
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Do the whole print paper with compression option
    ''' </summary>
    ''' <param name="theJobNumber">Caller's print job number</param>
    ''' <param name="ELFActivityToFollow">Flag to denote elf processing expected.</param>
    ''' <param name="SaveImage">Flag to denote save file expected.</param>
    ''' <returns>A Boolean indicating success or failure.</returns>
    ''' <remarks></remarks>
    Private Function PrintPaperWithCompression(ByVal theJobNumber As Integer, ByVal ELFActivityToFollow As Boolean, ByVal SaveImage As Boolean) As Boolean
        ' Added the compression code as a part of Compression changes

        ' 7.2.0.0 - 7/4/08 - add timestamp to status events.
        Dim theTimeStamp As DateTime = Now

        myRLECompress.PrintJobName = ThePrintJobName

        ' This needs SetUpForPrintingPaper to have built myPD first. The compressed job goes to
        ' the same printer that setup chose.
        myRLECompress.StartPrintDocumentNonDefault(myPD.PrinterSettings.PrinterName, 0, 0)

        ' When the compressed path fails, the compressed document is ended and the same pages are
        ' printed again through myPD without compression. Both outcomes report a spooled status
        ' afterwards.
        If PrintImageCompressed() = True Then
            If DoTrace(TraceLevel.Info) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("Printed compressed image.", TraceLevel.Info, sf.GetMethod().Name)
            End If

            ' SaveImage takes precedence over ELF in the reported outcome. SpooledNowSaving is
            ' sent whenever a save follows; otherwise the outcome is SpooledNowELF or
            ' SpooledToPrinter.
            If SaveImage = False Then
                If Not ELFActivityToFollow Then
                    RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.SpooledToPrinter)
                Else
                    RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.SpooledNowELF)
                End If
            Else
                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.SpooledNowSaving)
            End If
            myRLECompress.EndDocumentPrinting()
        Else
            If myRLECompress.FromHandleSucceeded Then
                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Unable to compress image for printing", theTimeStamp.ToString, ePrintJobOutcome.UnableToCompressImage)
                If DoTrace(TraceLevel.Warning) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TracePrintCom("Unable to compress image for printing", TraceLevel.Warning, sf.GetMethod().Name)
                End If
            Else
                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Unable to get handle for GDI+ bitmap", theTimeStamp.ToString, ePrintJobOutcome.UnableToCompressImage)
                If DoTrace(TraceLevel.Warning) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TracePrintCom("Unable to get handle for GDI+ bitmap", TraceLevel.Warning, sf.GetMethod().Name)
                End If
            End If
            myRLECompress.EndDocumentPrinting()
            ' The flag is cleared before the fallback print, and it stays False until
            ' PrintFilingWithOpts sets it again for the next filing.
            myCompressImage = False
            myPD.Print()
            If DoTrace(TraceLevel.Verbose) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("Printing compressed image complete.", TraceLevel.Verbose, sf.GetMethod().Name)
            End If
            theTimeStamp = DateTime.Now
            If SaveImage = False Then
                If Not ELFActivityToFollow Then
                    RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.SpooledToPrinter)
                Else
                    RaiseProcessStatusEvent(theJobNumber.ToString(), ThePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.SpooledNowELF)
                End If
            Else
                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.SpooledNowSaving)
            End If
        End If
        ' This always returns True, including after the uncompressed fallback, so failures are
        ' reported only through status events.
        Return True

    End Function


    '-------------------------Change related to JiraETHK-7024--------------------------------
    'The native GDI+ bitmaps can be 8 bit Grayscale, but not a native PixelFormat. Rather, they have a 256 color palette. 
    'Create the palette ourselves
    Private Function GetColorPalette(ByVal nColors As Integer) As System.Drawing.Imaging.ColorPalette
        ' This picks the smallest indexed format that holds nColors: up to 2 gives 1bpp, 3 to 16
        ' gives 4bpp, and above 16 gives 8bpp with 256 entries.
        Dim pf As System.Drawing.Imaging.PixelFormat = PixelFormat.Format1bppIndexed
        If nColors > 2 Then
            pf = PixelFormat.Format4bppIndexed
        End If
        If nColors > 16 Then
            pf = PixelFormat.Format8bppIndexed
        End If

        ' ColorPalette has no public constructor, so a 1x1 bitmap of the chosen format is created
        ' only to obtain a palette of the right size, then disposed.
        Dim img As New Bitmap(1, 1, pf)
        Dim plt As ColorPalette = img.Palette
        img.Dispose()

        Return plt
    End Function

    Private Sub SaveTmpTifFile(ByVal image As Image, ByVal fileName As String)
        Dim temp As String = GetTmpFileName()

        Dim bm As New Bitmap(image)
        bm.Save(fileName, Imaging.ImageFormat.Tiff)
        bm.Dispose()
    End Sub

    'Simple adaptation from Leadtools source, for an 8bit bitmap.
    Private Function CompressImageTo8Bit(ByVal image As Image) As Bitmap
        Dim w As Integer = image.Width
        Dim h As Integer = image.Height

        ' Create a two-color (black and white) palette
        Dim bm8 As New Bitmap(w, h, PixelFormat.Format8bppIndexed)
        ' There are two entries: z = 0 gives 0,0,0 (black) and z = 1 gives 255,255,255 (white).
        ' The pixel values written below are only ever 0 or 1.
        Dim plt As ColorPalette = GetColorPalette(2)
        For z As Integer = 0 To 1
            Dim nColor As Double = z * 255.0 / 1.0
            plt.Entries(z) = System.Drawing.Color.FromArgb(255, CInt(nColor), CInt(nColor), CInt(nColor))
        Next
        ' Assigning the palette back is what applies the entries; changes made to a palette read
        ' from Palette do not reach the image by themselves.
        bm8.Palette = plt

        ' Draw the source image into a 32-bit bitmap
        Dim bm32 As New Bitmap(w, h, PixelFormat.Format32bppArgb)
        Dim g As Graphics = Graphics.FromImage(bm32)
        g.PageUnit = GraphicsUnit.Pixel
        g.DrawImage(image, 0, 0, w, h)
        g.Dispose()

        ' Write from RGB to paletted 
        Dim sourceRectangle As New Drawing.Rectangle(0, 0, w, h)
        Dim bm8Data As Imaging.BitmapData = bm8.LockBits(sourceRectangle, Imaging.ImageLockMode.WriteOnly, _
                                                                    Imaging.PixelFormat.Format8bppIndexed)

        ' Start point of dest byte array
        Dim p8StartUP As IntPtr = bm8Data.Scan0
        Dim p8StartP As Long
        ' With a negative stride, Scan0 is the top row at the highest address. The start is moved
        ' down h - 1 rows to the lowest address, so the block copy below begins at the start of
        ' the buffer.
        If bm8Data.Stride > 0 Then
            p8StartP = p8StartUP.ToInt64
        Else
            ' Start point at the other end
            p8StartP = p8StartUP.ToInt64 + bm8Data.Stride * (h - 1)
        End If

        ' Create 8 bit array to contain dithered image
        Dim nStride8 As Integer = Math.Abs(bm8Data.Stride)
        ' The array's upper bound is h * nStride8, which is one byte more than the copy below
        ' uses. Row padding bytes past w stay 0.
        Dim aryProcessed(h * nStride8) As Byte
        Dim v As Integer

        ' Copy 24 bit bitmap to Imaging.BitmapData
        Dim bm32Copy As Bitmap
        bm32Copy = CType(bm32.Clone, Bitmap)
        ' CopyBitmap locks the clone as 24bpp, so m_PixBytes holds three bytes per pixel with each
        ' row padded to its stride, whatever the clone's own format.
        CopyBitmap(bm32Copy)
        ' Calc point at which get start of RGB pixels. 3 bytes per pixel
        Dim nSrcPix As Long = 0

        For y As Integer = 0 To h - 1
            For x As Integer = 0 To w - 1

                ' get "address" to save dither result
                v = y * nStride8 + x

                ' Get source pixel Red component value. Exact copy, so this byte is red source pixel of hBitmapdata
                Dim rRed As Byte = m_PixBytes(nSrcPix)
                Dim rGreen As Byte = m_PixBytes(nSrcPix + 1)
                Dim rBlue As Byte = m_PixBytes(nSrcPix + 2)
                nSrcPix += 3
                'Calculate grayscale value
                Dim fGray As Double = rRed * 0.299 + rGreen * 0.587 + rBlue * 0.114
                ' Dividing by 255 and rounding maps gray to palette index 0 (black) or 1 (white).
                ' A first byte of 255 with the others 0 gives gray 76.245, which scales to 0.299
                ' and so index 0. Gray 200 scales to 0.78 and so index 1. An exact half rounds to
                ' 0 under Math.Round's default to-even rule.
                Dim grayIndex As Double = Math.Round((fGray * 1) / 255.0)
                aryProcessed(v) = CByte(grayIndex)
            Next x

            ' Move pointer past the row's padding to the start of the next source row
            nSrcPix = (y + 1) * m_RowSizeBytes

        Next y

        ' Copy processed array into destination bitmap
        Win32API.CopyArrayTo(p8StartP, aryProcessed, h * nStride8)

        ' Unlock bits
        bm8.UnlockBits(bm8Data)

        ' Set DPI of output to 300
        bm8.SetResolution(300, 300)

        ' Return the result
        CompressImageTo8Bit = bm8

        ' The returned bitmap belongs to the caller. Only the two intermediate 32bpp bitmaps are
        ' disposed here.
        If Not (bm32 Is Nothing) Then
            bm32.Dispose()
            bm32 = Nothing
        End If
        If Not (bm32Copy Is Nothing) Then
            bm32Copy.Dispose()
            bm32Copy = Nothing
        End If
    End Function

    Private Sub CopyBitmap(ByVal bm As Bitmap)
        Dim rect As Rectangle = New Rectangle(0, 0, bm.Width, bm.Height)
        ' Locking as 24bpp yields converted pixel data regardless of the bitmap's own format.
        m_BitmapData = bm.LockBits(rect, Imaging.ImageLockMode.ReadWrite, Imaging.PixelFormat.Format24bppRgb)
        m_RowSizeBytes = m_BitmapData.Stride
        Dim iTotalBytes As Integer = m_BitmapData.Stride * m_BitmapData.Height
        ' ReDim sets the upper bound, so the array has one spare byte beyond the iTotalBytes that
        ' are copied.
        ReDim m_PixBytes(iTotalBytes)
        System.Runtime.InteropServices.Marshal.Copy(m_BitmapData.Scan0, m_PixBytes, 0, iTotalBytes)
        ' The lock is released before returning. Callers use only the copied m_PixBytes, never
        ' m_BitmapData.
        bm.UnlockBits(m_BitmapData)
        m_BitmapData = Nothing

    End Sub


    Private Sub PrintFilingWithOpts(ByVal ELFActivityToFollow As Boolean, ByVal theJobNumber As Integer, _
                ByVal thePrintJobName As String, _
                ByVal CompressImage As Boolean, _
                ByVal PrintPaper As Boolean, _
                ByVal SaveImage As Boolean)
        ' 7.2.0.0 - 7/4/08 - add timestamp to status events.
        Dim theTimeStamp As DateTime = Now

        Try
            ' we don't need the bitmap or the file if there is nothing to print or save to file.
            ' if we wanted to do other processing with the bitmap later then we could return it to 
            ' the caller. return it with a ByRef parameter.

            myCompressImage = CompressImage


            ' This is checked before any printer setup, so an empty filing never reaches the
            ' printer or the image file.
            If _Pages.Count = 0 Then
                ' 7.2.0.0 - 7/4/08 - add timestamp to status events.
                theTimeStamp = DateTime.Now
                RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.ZeroPageCountInPrintJob)
                If DoTrace(TraceLevel.Warning) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TracePrintCom("Unable to Print File - no pages in the filing. Print job name: " & thePrintJobName, TraceLevel.Warning, sf.GetMethod().Name)
                End If
                Exit Sub
            End If
            'Print Vendor Key If Specified
            PRINTER_LeftMargin = 25 '.25" since other forms offset 1/4-inch . EFAST modules move P2P line down past letterhead
            'IF form has been created to use header area, move down this many lines at standard 1/12 line- per-inch
            PRINTER_TopMargin = 15
            'Starting with page 0 to number of pages 
            PRINT_PAGEINDEX = 0
            Process_VendorKey()

            If PrintPaper Then

                ' Setup failures were already reported inside SetUpForPrintingPaper. This adds a
                ' PrinterIsNotValid event using the timestamp taken on entry.
                If Not SetUpForPrintingPaper(theJobNumber) Then
                    RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.PrinterIsNotValid)
                    If DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TracePrintCom("Printer settings invalid (Sixth check). Printer name: " & PrinterName, TraceLevel.Error, sf.GetMethod().Name)
                    End If
                    Exit Sub
                End If

                'Added for real-time printer check 5/2/2007
                If myPD.PrinterSettings.IsValid = False Then
                    RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.PrinterIsNotValid)
                    If DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TracePrintCom("Printer settings invalid (Sixth check). Printer name: " & PrinterName, TraceLevel.Error, sf.GetMethod().Name)
                    End If
                    Exit Sub
                End If
                'End Added for real-time printer check 5/2/2007

                'Document Name
                myPD.DocumentName = thePrintJobName

                ' 7.2.0.0 - 7/4/08 - add timestamp to status events.
                theTimeStamp = DateTime.Now
                RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.PrintingStarted)
                If DoTrace(TraceLevel.Verbose) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TracePrintCom("Printing started.", TraceLevel.Verbose, sf.GetMethod().Name)
                End If

                If myCompressImage Then
                    PrintPaperWithCompression(theJobNumber, ELFActivityToFollow, SaveImage)
                Else

                    ' A non-empty output file name switches to an interactive dialog with
                    ' print-to-file preselected. The user may clear it, and myPrintToFile records
                    ' the final choice.
                    If (Not (m_OutputFilename Is Nothing)) AndAlso (m_OutputFilename.Length > 0) Then
                        Dim pd As New PrintDialog
                        pd.PrinterSettings = myPD.PrinterSettings
                        pd.AllowPrintToFile = True
                        pd.PrintToFile = True

                        ' Cancelling returns from PrintFilingWithOpts only. The save step is
                        ' skipped, but ProcessFiling still runs any ELF step and raises
                        ' FilingProcessed.
                        If pd.ShowDialog() = Windows.Forms.DialogResult.Cancel Then
                            RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "Print to file job cancelled by user.", theTimeStamp.ToString, ePrintJobOutcome.PrintJobCancelledByUser)
                            If Not (myPD Is Nothing) Then
                                myPD.Dispose()
                            End If
                            Return
                        End If
                        myPrintToFile = pd.PrintToFile
                        ' The pages go to the output file when the user kept Print to file checked.
                        myPD.PrinterSettings.PrintToFile = myPrintToFile
                        myPD.PrinterSettings.PrintFileName = m_OutputFilename
                    End If

                    myPD.Print()
                    If DoTrace(TraceLevel.Verbose) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TracePrintCom("Printing image complete.", TraceLevel.Verbose, sf.GetMethod().Name)
                    End If
                    theTimeStamp = DateTime.Now
                    If SaveImage = False Then
                        If Not ELFActivityToFollow Then
                            RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.SpooledToPrinter)
                        Else
                            RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.SpooledNowELF)
                        End If
                    Else
                        RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.SpooledNowSaving)
                    End If
                End If

                ' The PrintDocument is disposed after each print, and the next filing's setup
                ' creates a new one.
                If Not (myPD Is Nothing) Then
                    myPD.Dispose()
                End If

            End If

            ' The save pass resets the margins and the page index to 0, since the print pass set
            ' different margins and may have advanced the index.
            If SaveImage Then


                ' File save part which is a second part of print paper. This code 
                ' follows that of PrintFiling_None_option above in the PrintPaper
                ' block - the one that's saving to a paper printer. will share
                ' code when we know if one or both modes work.

                ' beginning of the code that saves the image to the disk

                PRINTER_LeftMargin = 0 '.0" since other forms start writing points from 0,0 out at top left. EFAST modules move P2P line down past letterhead
                'IF form has been created to use header area, move down this many lines at standard 1/12 line- per-inch
                PRINTER_TopMargin = 0
                'Starting with page 0 to number of pages 
                PRINT_PAGEINDEX = 0


                SetImageFileName()

                Try
                    myEncoder = System.Drawing.Imaging.Encoder.SaveFlag
                    myImageCodecInfo = GetEncoderInfo("image/tiff")
                    myEncoderParameters = New System.Drawing.Imaging.EncoderParameters(1)
                Catch ex As Exception
                End Try

                Dim pageIndex As Integer

                ' multiPageTIFBitmap must be set by the time this loop ends, since the flush below
                ' uses it.
                For pageIndex = 0 To _Pages.Count - 1
                    DrawPage(theJobNumber, CompressImage, pageIndex, False, True, Nothing)
                    PRINT_PAGEINDEX = PRINT_PAGEINDEX + 1
                Next

                If Not myEncoderParameters.Param(0) Is Nothing Then
                    myEncoderParameters.Param(0).Dispose()
                End If

                'save the last frame
                myEncoderParameters.Param(0) = New System.Drawing.Imaging.EncoderParameter(myEncoder, System.Drawing.Imaging.EncoderValue.Flush)
                ' The Flush frame closes the multi-frame TIFF, and without it the file is left
                ' incomplete. It must come after the last page and before the bitmap is disposed.
                multiPageTIFBitmap.SaveAdd(myEncoderParameters)


                If Not myEncoderParameters.Param(0) Is Nothing Then
                    myEncoderParameters.Param(0).Dispose()
                End If

                If Not myEncoderParameters Is Nothing Then
                    myEncoderParameters.Dispose()
                    myEncoderParameters = Nothing
                End If

                ' Disposing releases the TIFF file that GDI+ holds open while frames are being
                ' added.
                If Not multiPageTIFBitmap Is Nothing Then
                    multiPageTIFBitmap.Dispose()
                    multiPageTIFBitmap = Nothing
                End If


                If Not myImageCodecInfo Is Nothing Then
                    myImageCodecInfo = Nothing
                End If
                If Not myEncoder Is Nothing Then
                    myEncoder = Nothing
                End If

                ' end of the code handling saving the image to the disk
                If Not ELFActivityToFollow Then
                    ' theTimeStamp here comes from the print step or from method entry, not from
                    ' the time the file was saved.
                    RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.FilingSaved)
                Else
                    RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", theTimeStamp.ToString, ePrintJobOutcome.FilingSavedNowELF)
                End If

            End If ' SaveImage

        Catch ex As Exception
            ' Any exception in the print or save steps ends here and is not rethrown.
            ' ProcessFiling therefore still goes on to ELF processing and its own completion
            ' event.
            theTimeStamp = DateTime.Now
            RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, ex.Message & " in PrintFilingWithOpts", theTimeStamp.ToString, ePrintJobOutcome.UnableToPrintFiling)
            RaiseMessage(0, "Error While Processing Filing")
            If DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("Unable to print filing: " & ex.Message, TraceLevel.Warning, sf.GetMethod().Name)
            End If
            RaiseMessage(0, ex.Message)
        End Try
    End Sub


End Class
