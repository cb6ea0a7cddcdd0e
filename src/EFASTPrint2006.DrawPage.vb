' Renders one page of a print job as a letter-size image: a preloaded form image or a blank white
' sheet, then the page's painted content, then either a draft message or a 2D and a 1D barcode.
' DrawPage is the entry point; it can save the image and then print the page by one of three
' routes. On the compressed route the page is built on an off-screen 300 dpi bitmap and handed to
' myRLECompress, which prints it or writes a test file. The barcodes are then drawn on the
' compressor's device context, and the page is ended. On the direct route everything is drawn
' straight onto the caller's Graphics. The methods share one barcode object created in DrawPage,
' along with PRINT_PAGEINDEX, _Pages, myPrintToFile, the draft settings and the _VendorID that
' Process_VendorKey sets.
Imports System.Drawing.Printing

Partial Public NotInheritable Class EFASTPrint2006

#Region " Local Variables & Constants "
#End Region

#Region "PrintPageWithCompression"
    ''' <summary>
    ''' Builds the page on a 2550 by 3300 bitmap at 300 dpi, which is 8.5 by 11 inches, and sends it
    ''' through myRLECompress. It then draws the barcodes on the compressor's device context and
    ''' ends the page. It returns False without ending the page when the form ID is invalid or
    ''' compression fails, and DrawPage passes that False on to its own caller.
    ''' </summary>
    Private Function PrintPageWithCompression(ByRef MyGraphics As System.Drawing.Graphics, ByVal theJobNumber As Integer, ByRef _Barcode As TalBar.clsTalBarClass) As Boolean
        Dim errorText As String
        Dim theBarCodeString As String
        Dim rectBitmapBounds As Rectangle
        Dim bgGraphic As System.Drawing.Graphics
        Dim formID As Integer
        Dim templateIndex As Integer
        Dim visualCodeString As String
        Dim ret As Integer
        Dim blnNoFormAvailable As Boolean = False
        Dim localLeftMargin As Int16
        Dim localTopMargin As Int16
        Dim newBmp As Drawing.Bitmap
        Dim pageNumber As Integer

        ' Margins become negative offsets, so the form is shifted left and up. With
        ' PRINTER_LeftMargin at 25, the form is drawn at x = (0 - 25) * 3 = -75.
        localLeftMargin = (0 - PRINTER_LeftMargin) * 3         'printer margins * fudge factor 
        localTopMargin = (0 - PRINTER_TopMargin) * 3           'printer margins * fudge factor

        Dim tempBitMap As Bitmap

        ' formID, pageNumber and templateIndex get no value in this method except through this
        ' call. The page lookup, the formID < 32 test and the log names below all rely on what the
        ' call leaves in them. A Nothing result means no form image is available for the page.
        tempBitMap = GetPreLoadedFormImage(formID, pageNumber, templateIndex)

        ' On an invalid form the job is reported as cancelled and False is returned before any
        ' bitmap is created, so nothing needs disposing at this point.
        If myIsValidFormID = False Then
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Invalid form ID greater than 32. Print job cancelled.", Now.ToString, ePrintJobOutcome.InvalidFormID)
            Return False
        End If

        ' With no form image, a blank white sheet takes its place. Page 2 of the system forms is
        ' made landscape at 3300 by 2550, and every other page is portrait at 2550 by 3300. _Pages
        ' is indexed with pageNumber - 1, so pageNumber is treated as 1-based. blnNoFormAvailable
        ' marks the bitmap as made here, so that only this one is disposed later.
        If tempBitMap Is Nothing Then
            If (_Pages.Item(pageNumber - 1).FormID = FormTypes.SystemForms And _Pages.Item(pageNumber - 1).PageNumber = 2) Then
                myIsLandscapeOrientation = True
                rectBitmapBounds = New Rectangle(0, 0, 3300, 2550)
                tempBitMap = New Bitmap(3300, 2550)
            Else
                myIsLandscapeOrientation = False
                rectBitmapBounds = New Rectangle(0, 0, 2550, 3300)
                tempBitMap = New Bitmap(2550, 3300)
            End If
            bgGraphic = Graphics.FromImage(tempBitMap)
            bgGraphic.FillRectangle(Brushes.White, rectBitmapBounds)
            bgGraphic.Dispose()
            blnNoFormAvailable = True
        Else
            ' A preloaded form image is always treated as portrait.
            myIsLandscapeOrientation = False
        End If

        If Not myIsValidFormID Then
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Invalid form ID greater than 32. Print job cancelled.", Now.ToString, ePrintJobOutcome.InvalidFormID)
            Return False
        End If

        ' The target is portrait letter size at 300 dpi whatever orientation was chosen above. The
        ' Document page unit is 1/300 inch, so at this resolution one unit is one pixel, and
        ' coordinates below such as the draft box are in pixels.
        newBmp = New Bitmap(2550, 3300)
        newBmp.SetResolution(300, 300)
        myImgGraphicPrintFast = Graphics.FromImage(newBmp)
        myImgGraphicPrintFast.PageUnit = GraphicsUnit.Document
        myImgGraphicPrintFast.DrawImage(tempBitMap, localLeftMargin, localTopMargin)
        ' DoEvents processes pending window messages between the long drawing steps, so other
        ' event handlers can run at each of these points.
        Windows.Forms.Application.DoEvents()

        ' True is passed on the compressed route, while PrintPaperNotToFile passes False for the
        ' same argument.
        PaintPage(theJobNumber, PRINT_PAGEINDEX, myImgGraphicPrintFast, localLeftMargin, localTopMargin, True)
        Windows.Forms.Application.DoEvents()

        ' A draft message takes the place of the barcodes. The page is still sent for compression
        ' but gets no 2D or 1D barcode and no success log line.
        If m_strDraftMessage <> "" Then
            Dim strngfmt As New Drawing.StringFormat
            Dim rectf As Drawing.RectangleF
            Dim theFont As Drawing.Font
            ' The draft box starts at (180, 2500) and is 2190 by 500. At 300 units per inch it
            ' sits 0.6 in from the left and about 8.33 in down, and it is 7.3 in wide and about
            ' 1.67 in tall.
            rectf = New Drawing.RectangleF(180, 2500, 2190, 500)
            Try
                ' If the configured font cannot be built, the default draft font name at size 16
                ' is used, so the message is still drawn.
                theFont = New Drawing.Font(m_strDraftFontName, m_intDraftFontSize)
            Catch ex As Exception
                theFont = New Drawing.Font(m_def_DraftFontName, 16)
            End Try
            If DraftAlignment = DraftAlignmentValues.Center Then
                strngfmt.Alignment = StringAlignment.Center
            ElseIf DraftAlignment = DraftAlignmentValues.RightJustify Then
                strngfmt.Alignment = StringAlignment.Far
            Else
                'default to Left System.Drawing.StringAlignment.Near
                strngfmt.Alignment = StringAlignment.Near
            End If
            ' With NoClip, text that overflows the rectangle is still drawn rather than cut off.
            strngfmt.FormatFlags = StringFormatFlags.NoClip
            myImgGraphicPrintFast.DrawString(m_strDraftMessage, theFont, Drawing.Brushes.Black, rectf, strngfmt)
            theFont.Dispose()
            strngfmt.Dispose()
            ' On failure, the Graphics, newBmp and a blank tempBitMap are released and False is
            ' returned. EndPage is not called on this path.
            If Not RLECompressImageAndPerhapsPrint(newBmp, theJobNumber) Then
                If blnNoFormAvailable Then tempBitMap.Dispose()
                myImgGraphicPrintFast.Dispose()
                newBmp.Dispose()
                Return False
            End If
            Windows.Forms.Application.DoEvents()
        Else

            Windows.Forms.Application.DoEvents()

            If Not RLECompressImageAndPerhapsPrint(newBmp, theJobNumber) Then
                If blnNoFormAvailable Then tempBitMap.Dispose()
                myImgGraphicPrintFast.Dispose()
                newBmp.Dispose()
                Return False
            Else
                ' The logged name is the two-digit form, the two-digit page, an underscore and the
                ' four-digit page index. Form 5, page 3, index 12 gives 0503_0012 under
                ' m_strImageLocation.
                LogThis("Printed Image with Compression: " & m_strImageLocation & "\" & Format(formID, "00") & Format(pageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & " " & Now.ToString)
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim st As New Diagnostics.StackTrace(True)
                    Dim frame As Diagnostics.StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("Printed Image with Compression: " & m_strImageLocation & "\" & Format(formID, "00") & Format(pageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & " " & Now.ToString, TraceLevel.Verbose, frame.GetMethod.Name)
                End If
            End If

            Windows.Forms.Application.DoEvents()
            ' Forms numbered 32 and above get no barcodes. The barcodes go onto myRLECompress.HDC
            ' after the image has been sent, and they must come before the EndPage call that
            ' closes the page.
            If formID < 32 Then
                'Add to print buffer the 2D Barcode  1325 is max we can set buffer could be up to 1822
                theBarCodeString = Left(BuildBarcodeString(PRINT_PAGEINDEX), 1325) & Chr(0)
                _Barcode.MessageBuffer2D = theBarCodeString
                _Barcode.OutputHDC = myRLECompress.HDC
                ' The 2D symbol is placed 0.5 in from the left and 8.2 in down. A nonzero return
                ' is reported through a status event but does not stop the page.
                _Barcode.Preferences = 65536
                _Barcode.XPosInInches = 0.5
                _Barcode.YPosInInches = 8.2
                ret = _Barcode.Print_2DBarcode
                If ret <> 0 Then RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, GetTalBarErrString(ret), Now.ToString, ePrintJobOutcome.UnableToRender2DBarcodeSave)
                Windows.Forms.Application.DoEvents()
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim st As New Diagnostics.StackTrace(True)
                    Dim frame As Diagnostics.StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("Printed 2 D Barcode", TraceLevel.Verbose, frame.GetMethod.Name)
                End If
                ' Worked example: form 5, page 3 gives "05" & "06" & vendor ID & "03" & "0".
                ' Mid on VALID_YEAR 2006 takes its last two digits. A Nothing vendor ID drops out
                ' of the string.
                visualCodeString = Format(formID, "00") & Mid(VALID_YEAR, 3, 2) & _VendorID & Format(pageNumber, "00") & "0"
                visualCodeString = GenerateChecksum(visualCodeString)
                _Barcode.MessageBuffer = visualCodeString
                _Barcode.Preferences = 2 'This tells the 1D barcode not to calculate and pad checksum on end
                _Barcode.XPosInInches = 2.4
                _Barcode.YPosInInches = 9.7
                ' Only MessageBuffer, Preferences and position change from the 2D call. OutputHDC
                ' and the fixed settings from DrawPage carry over to this 1D call at 2.4 in by 9.7
                ' in.
                ret = _Barcode.Print_Barcode
                If ret <> 0 Then
                    errorText = GetTalBarErrString(ret)
                    RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, errorText, Now.ToString, ePrintJobOutcome.UnableToRender2DBarcodeSave)
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim st As New Diagnostics.StackTrace(True)
                        Dim frame As Diagnostics.StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Unable to print to file 1D bar code:" & Format(formID, "00") & Format(pageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to print to file 1D barcode: " & errorText, TraceLevel.Warning, frame.GetMethod.Name)
                    End If
                End If
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim st As New Diagnostics.StackTrace(True)
                    Dim frame As Diagnostics.StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("Printed 1 D Barcode", TraceLevel.Verbose, frame.GetMethod.Name)
                End If
                Windows.Forms.Application.DoEvents()
            End If
        End If
        ' EndPage closes the page on both the draft branch and the barcode branch. The bitmap and
        ' Graphics are released after it, and a preloaded tempBitMap is left alone because it was
        ' not made here.
        myRLECompress.EndPage()
        newBmp.Dispose()
        myImgGraphicPrintFast.Dispose()
        If blnNoFormAvailable Then tempBitMap.Dispose()
        Return True
    End Function
#End Region

#Region "DrawPage"

    ''' <summary>
    ''' The order is fixed: the image is saved first if SaveImage is set, then printed if PrintPaper
    ''' is set, and both can run for one page. Printing takes one of three routes: compressed, to
    ''' file, or drawn directly on MyGraphics. Returns False only when a compressed page could not
    ''' be sent, so that the filing is printed again without compression; other failures surface
    ''' only through status events and traces.
    ''' </summary>
    Private Function DrawPage(ByVal theJobNumber As Integer, ByVal CompressImage As Boolean, ByVal PageIndex As Integer, ByVal PrintPaper As Boolean, ByVal SaveImage As Boolean, ByRef MyGraphics As System.Drawing.Graphics) As Boolean

        ' Static locals live as long as the object, so one barcode object serves every page.
        ' IsInitialized starts True and is cleared after the block, so these fixed settings are
        ' applied only on the first call. Per-page properties set later by the callees stay set
        ' from one page to the next.
        Static tlBar As New TalBar.clsTalBarClass
        Static IsInitialized As Boolean = True
        If IsInitialized Then
            With tlBar
                'Static barcode values
                .BarWidthReduction = 20
                .PDFMaxRows = 42
                .PDFMaxCols = 29
                .PDFPctOverhead = 11
                .PDFSecurityLevel = 9
                .BGColor = &HFFFFFF
                .PDFModuleWidth = 38
                'DataMatrix properties
                .OutputFilename = ""
                .OutputOption = 3
                .BarCodeHeight = 1270
                .Fontname = m_def_DraftFontName
                .FontSize = m_def_DraftFontSize
                '1D
                .NarrowBarWidth = 50
                .NarrowToWideRatio = 25
            End With
            IsInitialized = False
        End If

        ' The save flag is recorded before either step runs. PrintPaperNotToFile sets it back to
        ' False when that route is taken.
        gblnSaveImages = SaveImage

        'Print the page to hard drive if requested
        Dim localLeftMargin As Int16
        Dim localTopMargin As Int16

        localLeftMargin = (0 - PRINTER_LeftMargin) * 3         'printer margins * fudge factor 
        localTopMargin = (0 - PRINTER_TopMargin) * 3           'printer margins * fudge factor 

        ' Saving comes before printing, and its outcome does not change what DrawPage returns.
        If SaveImage Then
            SaveImageEx(MyGraphics, theJobNumber, tlBar)
        End If

        'Print the page to printer if requested
        If PrintPaper Then
            ' Only this route can make DrawPage return False. The other two routes set document
            ' units on MyGraphics first. A to-file failure is only traced, and the result of
            ' PrintPaperNotToFile is not checked.
            If CompressImage = True Then
                If Not PrintPageWithCompression(MyGraphics, theJobNumber, tlBar) Then Return False
            Else
                MyGraphics.PageUnit = GraphicsUnit.Document
                If myPrintToFile = True Then
                    If LocalPrintToFile(MyGraphics, theJobNumber, tlBar) = False Then
                        If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                            Dim st As New Diagnostics.StackTrace(True)
                            Dim frame As Diagnostics.StackFrame = st.GetFrame(0)
                            TraceWrapper.TracePrintCom("Drawing image on the bitmap failed while printing to file.", TraceLevel.Warning, frame.GetMethod.Name)
                        End If
                    End If
                Else
                    PrintPaperNotToFile(MyGraphics, theJobNumber, tlBar)
                End If
            End If
        End If
        Return True
    End Function
#End Region

#Region "PrintPaperNotToFile"

    ''' <summary>
    ''' Draws the page straight onto the caller's Graphics. It draws the form image or a blank
    ''' sheet, then the page content, then either the draft message or the two barcodes on that
    ''' Graphics' device context. Unlike the compressed route it never sends a page to the
    ''' compressor or ends one, and its blank sheet is always portrait.
    ''' </summary>
    Private Function PrintPaperNotToFile(ByRef MyGraphics As System.Drawing.Graphics, ByVal theJobNumber As Integer, ByRef _Barcode As TalBar.clsTalBarClass) As Boolean
        MyGraphics.PageUnit = GraphicsUnit.Document
        Dim errorText As String
        Dim localLeftMargin As Int16
        Dim localTopMargin As Int16
        Dim formID As Integer
        Dim templateIndex As Integer
        Dim ret As Integer
        Dim theBarcodeString As String
        Dim pageNumber As Integer
        ' Clears the save flag that DrawPage set from its SaveImage argument.
        gblnSaveImages = False

        Dim blnNoFormAvailable As Boolean = False

        localLeftMargin = (0 - PRINTER_LeftMargin) * 3         'printer margins * fudge factor 
        localTopMargin = (0 - PRINTER_TopMargin) * 3           'printer margins * fudge factor 

        Dim tempBitMap As Bitmap

        ' As on the compressed route, formID and pageNumber get values only through this call, and
        ' an invalid form returns False before anything is drawn.
        tempBitMap = GetPreLoadedFormImage(formID, pageNumber, templateIndex)

        If myIsValidFormID = False Then
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Invalid form ID greater than 32. Print job cancelled.", Now.ToString, ePrintJobOutcome.InvalidFormID)
            Return False
        End If

        If tempBitMap Is Nothing Then
            Dim bgGraphic As System.Drawing.Graphics
            tempBitMap = New Bitmap(2550, 3300)
            Dim rectBitmapBounds As New Rectangle(0, 0, 2550, 3300)
            bgGraphic = Graphics.FromImage(tempBitMap)
            bgGraphic.FillRectangle(Brushes.White, rectBitmapBounds)
            bgGraphic.Dispose()
            blnNoFormAvailable = True
        End If

        'Since using ctxtSystem Form image instead of BMP files,
        'the graphic object created from HDC works differently. Instead,
        'the graphic object is created from the form drawing object.

        Try
            ' A failure to draw the form is traced and swallowed, so the page content and barcodes
            ' are still drawn on the sheet without its form.
            MyGraphics.DrawImage(tempBitMap, localLeftMargin, localTopMargin)
        Catch ex As Exception
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim st As New System.Diagnostics.StackTrace(True)
                Dim frame As System.Diagnostics.StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Drawing non compressed image on the bitmap failed.", TraceLevel.Warning, frame.GetMethod.Name)
            End If
        End Try

        'Print bar codes and text
        PaintPage(theJobNumber, PRINT_PAGEINDEX, MyGraphics, localLeftMargin, localTopMargin, False)

        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st As New Diagnostics.StackTrace(True)
            Dim frame As Diagnostics.StackFrame = st.GetFrame(0)
            TraceWrapper.TracePrintCom("Painted text image on the page - not compression.", TraceLevel.Verbose, frame.GetMethod.Name)
        End If

        ' As on the compressed route, a draft message replaces both barcodes.
        If m_strDraftMessage <> "" Then
            Dim strngfmt As New System.Drawing.StringFormat
            Dim rectf As System.Drawing.RectangleF
            Dim theFont As System.Drawing.Font
            ' The draft box and the font fallback match the compressed route.
            rectf = New System.Drawing.RectangleF(180, 2500, 2190, 500)
            Try
                theFont = New System.Drawing.Font(m_strDraftFontName, m_intDraftFontSize)
            Catch ex As Exception
                theFont = New System.Drawing.Font(m_def_DraftFontName, 16)
            End Try

            If DraftAlignment = DraftAlignmentValues.Center Then
                strngfmt.Alignment = StringAlignment.Center
            ElseIf DraftAlignment = DraftAlignmentValues.RightJustify Then
                strngfmt.Alignment = StringAlignment.Far
            Else
                'default to Left System.Drawing.StringAlignment.Near
                strngfmt.Alignment = StringAlignment.Near
            End If
            strngfmt.FormatFlags = StringFormatFlags.NoClip
            MyGraphics.DrawString(m_strDraftMessage, theFont, System.Drawing.Brushes.Black, rectf, strngfmt)
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim st As New System.Diagnostics.StackTrace(True)
                Dim frame As System.Diagnostics.StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Writing draft message '" & m_strDraftMessage & "'", TraceLevel.Verbose, frame.GetMethod.Name)
            End If
            theFont.Dispose()
            strngfmt.Dispose()
        Else

            'Do not print bar code or visual code on separator page
            If formID < 32 Then

                'Add to print buffer the 2D Barcode
                Dim theHDC As IntPtr = MyGraphics.GetHdc
                MyGraphics.ReleaseHdc(theHDC)
                ' The 1325-character cap, terminator, position and preferences are the same as on
                ' the compressed route. Here a 2D failure is also written to the log as well as
                ' raised.
                theBarcodeString = Left(BuildBarcodeString(PRINT_PAGEINDEX), 1325) & Chr(0)
                _Barcode.MessageBuffer2D = theBarcodeString
                _Barcode.OutputHDC = theHDC.ToInt64
                _Barcode.Preferences = 65536
                _Barcode.XPosInInches = 0.5
                _Barcode.YPosInInches = 8.2
                ret = _Barcode.Print_2DBarcode
                If ret <> 0 Then
                    errorText = GetTalBarErrString(ret)
                    RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, errorText, Now.ToString, ePrintJobOutcome.UnableToRender2DBarcodeSave)
                    LogThis("Unable to print 2D bar code: " & Format(formID, "00") & Format(pageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable print 2 D barcode: " & errorText)
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim st As New System.Diagnostics.StackTrace(True)
                        Dim frame As System.Diagnostics.StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("UnableToRender2DBarcodeSave: \" & Format(formID, "00") & Format(pageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to print to file 2 D barcode: " & errorText, TraceLevel.Warning, frame.GetMethod.Name)
                    End If
                End If
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim st As New System.Diagnostics.StackTrace(True)
                    Dim frame As System.Diagnostics.StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("Printed 2 D Bar Code - non compressed base image", TraceLevel.Verbose, frame.GetMethod.Name)
                End If
                Windows.Forms.Application.DoEvents()
                Dim visualCodeString As String
                visualCodeString = Format(formID, "00") & Mid(VALID_YEAR, 3, 2) & _VendorID & Format(pageNumber, "00") & "0"
                visualCodeString = GenerateChecksum(visualCodeString)
                _Barcode.MessageBuffer = visualCodeString
                _Barcode.Preferences = 2 'This tells the 1D barcode not to calculate and pad checksum on end
                _Barcode.XPosInInches = 2.4
                _Barcode.YPosInInches = 9.7
                ret = _Barcode.Print_Barcode
                ' A 1D failure on this route is reported as UnableToRender1DBarcodeSave.
                If ret <> 0 Then RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, GetTalBarErrString(ret), Now.ToString, ePrintJobOutcome.UnableToRender1DBarcodeSave)
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim st As New System.Diagnostics.StackTrace(True)
                    Dim frame As System.Diagnostics.StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("Printed 1 D Bar Code - non compressed base image", TraceLevel.Verbose, frame.GetMethod.Name)
                End If
                Windows.Forms.Application.DoEvents()
            End If
        End If
        ' Only a blank sheet made in this method is disposed; a preloaded form image is not.
        If blnNoFormAvailable Then tempBitMap.Dispose()

    End Function
#End Region

#Region " RECompressImageAndPrint "

    ''' <summary>
    ''' Sends a separator page with the fixed arguments 0 and FormSource and ends the page itself.
    ''' This differs from RLECompressImageAndPerhapsPrint, whose caller ends the page after the
    ''' barcodes. If compression throws, it raises UnableToCompressImage and returns False.
    ''' </summary>
    Private Function RLECompressImageAndPrint(ByRef aBitmapIn As Bitmap, ByVal theJobNumber As Integer) As Boolean
        Dim myimageHandle As IntPtr

        Try
            ' GetHbitmap creates a GDI bitmap handle from the image. DeleteObject releases that
            ' handle after the compressor call and before the page is ended.
            myimageHandle = aBitmapIn.GetHbitmap()
            myRLECompress.RLECompressAndPrint(myimageHandle.ToInt64, 0, PaperSourceKind.FormSource)
            DeleteObject(myimageHandle)
            myRLECompress.EndPage()
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim st As New System.Diagnostics.StackTrace(True)
                Dim frame As System.Diagnostics.StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Successfully compressed separator page image and printed.", TraceLevel.Verbose, frame.GetMethod.Name)
            End If
            Return True
        Catch mierror As Exception
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Cannot compress separator page bitmap: " & mierror.Message, Now.ToString, ePrintJobOutcome.UnableToCompressImage)
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim st As New System.Diagnostics.StackTrace(True)
                Dim frame As System.Diagnostics.StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to compress separator page image.", TraceLevel.Warning, frame.GetMethod.Name)
            End If
            Return False
        End Try
    End Function

#End Region

#Region " RECompressImage - Possible Print - if not printing then creates a tif file. "
    ''' <summary>
    ''' Compresses the page image and, unless myPrintToFile is set, prints it to the tray named for
    ''' the current page. The caller ends the page. In to-file mode nothing is printed, and the
    ''' compressed output goes to a numbered file on the C drive.
    ''' </summary>
    Private Function RLECompressImageAndPerhapsPrint(ByRef aBitmapIn As Bitmap, ByVal theJobNumber As Integer) As Boolean
        Dim myimageHandle As IntPtr
        Try
            ' The counter is Static, so it lives with the object and numbers the files 0, 1, 2 and
            ' so on across all pages. It advances only in to-file mode.
            Static s_intNum As Integer = 0
            myimageHandle = aBitmapIn.GetHbitmap()
            If myPrintToFile Then
                myRLECompress.RLECompressOnly(myimageHandle.ToInt64, "c:\testcompress" & s_intNum.ToString & ".bmp")
                DeleteObject(myimageHandle)
                s_intNum += 1
            Else
                ' The second argument is 1 for page 2 of the system forms, the page drawn as
                ' landscape, and 0 for all others. The tray comes from GetTrayType, so an unknown
                ' tray name goes out as FormSource.
                If _Pages.Item(PRINT_PAGEINDEX).FormID = FormTypes.SystemForms And _Pages.Item(PRINT_PAGEINDEX).PageNumber = 2 Then
                    myRLECompress.RLECompressAndPrint(myimageHandle.ToInt64, 1, GetTrayType(_Pages.Item(PRINT_PAGEINDEX).PrinterTray))
                Else
                    myRLECompress.RLECompressAndPrint(myimageHandle.ToInt64, 0, GetTrayType(_Pages.Item(PRINT_PAGEINDEX).PrinterTray))
                End If
                DeleteObject(myimageHandle)
            End If
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim st As New System.Diagnostics.StackTrace(True)
                Dim frame As System.Diagnostics.StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Successfully compressed image.", TraceLevel.Verbose, frame.GetMethod.Name)
            End If
            Return True
        Catch mierror As Exception
            ' myimageHandle starts as IntPtr.Zero, so if GetHbitmap itself throws there is no
            ' handle to release.
            If myimageHandle <> IntPtr.Zero Then DeleteObject(myimageHandle)
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Cannot compress bitmap: " & mierror.Message, Now.ToString, ePrintJobOutcome.UnableToCompressImage)
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim st As New System.Diagnostics.StackTrace(True)
                Dim frame As System.Diagnostics.StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to compressed image.", TraceLevel.Warning, frame.GetMethod.Name)
            End If
            Return False
        End Try

    End Function
#End Region

#Region "Return printer source kind from paper source kind"

    ''' <summary>
    ''' Maps a tray name to a PaperSourceKind. Names match after Trim and UCase, and the first
    ''' matching source wins. An unknown name returns FormSource, the same value the separator page
    ''' is sent with. An empty name returns zero, the default of the return type. A name of only
    ''' spaces is not empty here, so it gets FormSource.
    ''' </summary>
    Private Function GetTrayType(ByVal inTrayName As String) As PaperSourceKind
        If inTrayName <> "" Then
            Dim foundTray As Boolean = False

            ' Sources come from the printer currently set in myPD, so the same name can map to a
            ' different kind if that printer changes.
            For Each PrinterPaperSource As PaperSource In myPD.PrinterSettings.PaperSources
                If UCase(Trim(inTrayName)) = UCase(Trim(PrinterPaperSource.SourceName)) Then
                    GetTrayType = PrinterPaperSource.Kind
                    foundTray = True
                    Exit For
                End If
            Next

            If foundTray = False Then
                GetTrayType = PaperSourceKind.FormSource
            End If
        End If
    End Function
#End Region

#Region "Process Vendor"

    ''' <summary>
    ''' Both print routes read _VendorID, set here, into the visual code of each barcoded page.
    ''' Pages drawn before this runs use whatever value the field held at that time.
    ''' </summary>
    Private Sub Process_VendorKey()
        _VendorID = ValidateKey(m_VendorKey)
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st As New Diagnostics.StackTrace(True)
            Dim frame As Diagnostics.StackFrame = st.GetFrame(0)
            TraceWrapper.TracePrintCom("Completed vendor key validation process.", TraceLevel.Verbose, frame.GetMethod.Name)
        End If
    End Sub

#End Region

#Region "Control Constants"
#End Region

#Region "Default Properties"

#End Region

End Class
