' Renders print-job pages to bitmaps for print-to-file output and stores pages in a multi-page
' compressed TIFF. LocalPrintToFile builds one page at 300 dpi from a preloaded form image or a
' blank sheet, adds the PaintPage content, and then adds either draft text or the 1D and 2D
' barcodes. SaveImageToCompressedTIFFile adds each bitmap as a TIFF frame: the first successful
' call creates the file and later calls append pages to the same multiPageTIFBitmap. They rely on
' the class fields myEncoderParameters, myEncoder, myImageCodecInfo and multiPageTIFBitmap, and
' report failures through RaiseProcessStatusEvent and tracing.
Option Strict Off
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Management.ManagementObject
Imports System.Management.ManagementObjectCollection
Imports TalBar
Imports System.Diagnostics
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class EFASTPrint2006
    Implements IDisposable

    ''' <summary>
    ''' Adds one page to the multi-page TIFF and returns True on success; on success the passed
    ''' bitmap is disposed, so callers must not use it afterwards.
    ''' </summary>
    Private Function SaveImageToCompressedTIFFile(ByVal myImage As Bitmap, ByVal myFile As String) As Boolean

        ' A missing image is only traced and gives False; it does not raise a status event and
        ' does not change the first-page state.
        If myImage Is Nothing Then

            If DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("Unable to save image. Image is nothing : " & myFile, TraceLevel.Error, sf.GetMethod.Name)
            End If

            Return False
        End If


        ' Static, so it keeps its value across calls on this instance; it turns False only after a
        ' successful save, so a failed first page leaves the next call to start the file again.
        Static First As Boolean = True


        Try


            ' The GDI+ multi-page pattern needs the first frame saved with MultiFrame, which opens
            ' the file, and every later frame added with SaveAdd and FrameDimensionPage.
            If First Then


                'Save the first one if we are the First... assume 300dpi tiff
                myEncoderParameters.Param(0) = New EncoderParameter(myEncoder, Imaging.EncoderValue.MultiFrame)

                ' The 8-bit copy is kept in multiPageTIFBitmap as the frame container that later
                ' SaveAdd calls append to, so it must stay alive between calls.
                multiPageTIFBitmap = CompressImageTo8Bit(myImage)

                ' The first frame is written to the file named by myImageFileName.
                multiPageTIFBitmap.Save(myImageFileName, myImageCodecInfo, myEncoderParameters)
                If myEncoderParameters.Param(0) IsNot Nothing Then
                    myEncoderParameters.Param(0).Dispose()
                End If

                'SEt up savemode for rest
                myEncoderParameters.Param(0) = New EncoderParameter(myEncoder, Imaging.EncoderValue.FrameDimensionPage)
                ' The original is released once the reduced copy has been saved.
                myImage.Dispose()
            Else
                ' Later pages are reduced into a temporary copy that the Finally disposes even
                ' when SaveAdd throws.
                Dim myTempImage As Bitmap
                myTempImage = CompressImageTo8Bit(myImage)
                Try
                    multiPageTIFBitmap.SaveAdd(myTempImage, myEncoderParameters)
                Finally
                    myTempImage.Dispose()
                End Try
                myImage.Dispose()
            End If

            First = False

            Return True

        Catch ex As Exception

            ' Any save error is reported as UnableToSaveImage and the method returns False; the
            ' caller's bitmap is not disposed on this path.
            RaiseProcessStatusEvent(myPrintJobNumber.ToString, myPrintJobName, ex.Message, Now.ToString, ePrintJobOutcome.UnableToSaveImage)

            If DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("Unable to save image : " & myFile, TraceLevel.Error, sf.GetMethod.Name)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False only for an invalid form ID; barcode failures are reported through events and
    ''' logging, but the method still returns True.
    ''' </summary>
    Private Function LocalPrintToFile(ByRef MyGraphics As Graphics, ByVal theJobNumber As Integer, ByRef _Barcode As TalBar.clsTalBarClass) As Boolean
        Dim theDocName As String
        Dim theFormID As Integer
        Dim thePageNumber As Integer
        Dim theTemplateIndex As Integer
        Dim theScanMessage As String

        Dim rtnCode As Integer

        Dim newBitmap As Drawing.Bitmap
        Dim myImgGraphicPrint As Graphics
        Dim myReturnBitMap As Drawing.Bitmap
        Dim myFreeImage As Boolean = False

        'Setup the margins
        Dim PrintOffSetLeft As Int16 = -1 * PRINTER_LeftMargin * 3
        ' Negated margins shift the drawn content up and left; for example, a left margin of 25
        ' gives an offset of -75 document units (1/300 inch).
        Dim PrintOffSetTop As Integer = (-1 * PRINTER_TopMargin * 3)

        myReturnBitMap = GetPreLoadedFormImage(theFormID, thePageNumber, theTemplateIndex)

        ' This check runs before anything is drawn on MyGraphics, so a rejected job leaves the
        ' target untouched.
        If myIsValidFormID = False Then
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Invalid form ID greater than 32. Print job cancelled.", Now.ToString, ePrintJobOutcome.InvalidFormID)
            Return False
        End If

        ' When no preloaded form image is available, a white 2550 x 3300 sheet (8.5 x 11 inches at
        ' 300 dpi) is used. myFreeImage marks that this method owns the sheet and must dispose it.
        If myReturnBitMap Is Nothing Then

            'Set up the Image Bitmap...
            myReturnBitMap = New Drawing.Bitmap(2550, 3300)
            Dim myFullImageRect As New Drawing.Rectangle(0, 0, 2550, 3300)

            myImgGraphicPrint = System.Drawing.Graphics.FromImage(myReturnBitMap)
            myImgGraphicPrint.FillRectangle(Brushes.White, myFullImageRect)
            myImgGraphicPrint.Dispose()
            myFreeImage = True
        End If

        ' SetResolution(300, 300) makes Document units (1/300 inch) match pixels one to one on
        ' this bitmap.
        newBitmap = New Drawing.Bitmap(2550, 3300)
        newBitmap.SetResolution(300, 300)

        myImgGraphicPrintFast = System.Drawing.Graphics.FromImage(newBitmap)

        ' myImgGraphicPrintFast is a class field and not a local, so PaintPage draws through the
        ' same object that is disposed at the end.
        myImgGraphicPrintFast.PageUnit = GraphicsUnit.Document
        myImgGraphicPrintFast.DrawImage(myReturnBitMap, PrintOffSetLeft, PrintOffSetTop)

        'Paint the rest of the Page
        PaintPage(theJobNumber, PRINT_PAGEINDEX, myImgGraphicPrintFast, PrintOffSetLeft, PrintOffSetTop, False)

        'draw the image on the permanent graphic
        MyGraphics.DrawImage(newBitmap, 0, 0)


        ' A draft message replaces the barcodes. Barcodes are drawn only when there is no draft
        ' text and the form ID is below 32.
        If m_strDraftMessage <> "" Then

            Dim x As New StringFormat
            ' The rectangle is in MyGraphics's current units, and NoClip lets longer text run past
            ' it instead of being cut off.
            Dim theRectF As New RectangleF(180, 2500, 2190, 500)

            Dim draftfont As Font
            Try
                ' If the configured font cannot be created, the default draft font name at size 16
                ' is used instead.
                draftfont = New Font(m_strDraftFontName, m_intDraftFontSize)

            Catch
                'Fall back to defaults if needed
                draftfont = New Font(m_def_DraftFontName, 16)
            End Try
            ' Center maps to Center and RightJustify to Far; any other value falls back to Near
            ' (left).
            If DraftAlignment = DraftAlignmentValues.Center Then
                x.Alignment = StringAlignment.Center
            Else
                If DraftAlignment = DraftAlignmentValues.RightJustify Then
                    x.Alignment = StringAlignment.Far
                Else
                    x.Alignment = StringAlignment.Near
                End If
            End If

            x.FormatFlags = StringFormatFlags.NoClip

            'Draw it on the page, since the page bitmap was already drawn there above
            MyGraphics.DrawString(m_strDraftMessage, draftfont, Brushes.Black, theRectF, x)
            draftfont.Dispose()
            x.Dispose()
            ' Lets queued window messages run after drawing the draft text.
            System.Windows.Forms.Application.DoEvents()

        ElseIf theFormID < 32 Then

            'Don't print the barcodes for 32 templates we distribute
            _Barcode.OutputOption = TalBar.clsTalBarClass.cfObject.Bmp_Image

            'Use the 2D barcode...(DOC file)
            Dim theHDC As System.IntPtr

            'Can't send a reporting object to a physical object.
            If MyGraphics IsNot Nothing Then
                ' The device context is passed to the barcode library only as a numeric handle
                ' value and released right away. If MyGraphics is Nothing, OutputHDC keeps its
                ' previous value.
                theHDC = MyGraphics.GetHdc
                _Barcode.OutputHDC = theHDC.ToInt64
                MyGraphics.ReleaseHdc(theHDC)
            End If

            ' The 2D payload is cut to its first 1325 characters and ends with a null character.
            _Barcode.MessageBuffer2D = Microsoft.VisualBasic.Left(BuildBarcodeString(PRINT_PAGEINDEX), 1325) & Chr(0)
            _Barcode.Preferences = clsTalBarClass.cfPreference.Import_Image
            _Barcode.XPosInInches = 0.5
            _Barcode.YPosInInches = 8.2
            rtnCode = _Barcode.Print_2DBarcode

            ' A nonzero return code means failure; it is turned into text, then reported, logged
            ' and traced, and processing continues with the 1D barcode.
            If rtnCode Then
                theScanMessage = GetTalBarErrString(rtnCode)
                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, theScanMessage, Now.ToString, ePrintJobOutcome.UnableToRender2DBarcodeSave)

                LogThis("Unable to print bar code to file:" & Format(theFormID, "00") & Format(thePageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to print 2 D barcode top file: " & theScanMessage)

                If DoTrace(TraceLevel.Error) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)

                    TracePrintCom("UnableToRender2DBarcodeSave: \" & Format(theFormID, "00") & Format(thePageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to print to file 2 D barcode: " & theScanMessage, TraceLevel.Error, sf.GetMethod.Name)
                End If

            End If

            If DoTrace(TraceLevel.Info) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)

                TracePrintCom("Print to file 2 D Barcode", TraceLevel.Info, sf.GetMethod.Name)
            End If

            ' Example: form 5, page 7 and vendor ID "X" give "05" & "06" & "X" & "07" & "0" =
            ' "0506X070" before the checksum step.
            theDocName = Format(theFormID, "00") & Mid(VALID_YEAR, 3, 2) & _VendorID & Format(thePageNumber, "00") & "0"

            'Add the checksum to it. ..
            theDocName = GenerateChecksum(theDocName)

            _Barcode.MessageBuffer = theDocName
            ' This assignment replaces the 2D-barcode preferences set above, and the next line
            ' adds Human_Readable on top.
            _Barcode.Preferences = clsTalBarClass.cfPreference.Use_Background_Color_Attribute Or clsTalBarClass.cfPreference.Insert_Bearbars
            _Barcode.Preferences = _Barcode.Preferences Or clsTalBarClass.cfPreference.Human_Readable
            _Barcode.XPosInInches = 2.4
            _Barcode.YPosInInches = 9.7
            rtnCode = _Barcode.Print_Barcode
            If rtnCode Then
                theScanMessage = GetTalBarErrString(rtnCode)

                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, theScanMessage, Now.ToString, ePrintJobOutcome.UnableToRender2DBarcodeSave)

                If DoTrace(TraceLevel.Error) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TracePrintCom("Unable to print to file 1D bar code: " & Format(theFormID, "00") & Format(thePageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to print to file 1D barcode: " & theScanMessage, TraceLevel.Error, sf.GetMethod.Name)
                End If
            End If

            If DoTrace(TraceLevel.Info) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)

                TracePrintCom("Print to file 1 D Barcode", TraceLevel.Info, sf.GetMethod.Name)
            End If
        End If

        ' Only bitmaps created here are freed; a preloaded form image is left alone because
        ' myFreeImage is False for it.
        If myImgGraphicPrintFast IsNot Nothing Then
            myImgGraphicPrintFast.Dispose()
        End If
        If newBitmap IsNot Nothing Then
            newBitmap.Dispose()
        End If
        If myFreeImage Then
            If myReturnBitMap IsNot Nothing Then
                myReturnBitMap.Dispose()
            End If
        End If

        Return True
    End Function

#Region " Draft Functionality"

    'Local variable(s) to hold property value(s)


#End Region

End Class
