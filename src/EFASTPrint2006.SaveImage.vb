' Renders one page of a print job onto a 300-dpi bitmap and stores it as a compressed TIFF in the
' image folder. SaveImageEx starts from the preloaded form background, or a blank white page, and
' paints the page's data through PaintPage. It then stamps either the draft message or, for form
' IDs below 32, a 2D and a 1D barcode. The TalBar component writes each barcode to a WMF file in
' the startup folder, and the page reads it back from there. The page index, image folder, draft
' settings and form-ID validity flag are shared class state. Barcode and folder failures are
' reported but do not stop the save, and the result is True only when the TIFF save succeeds.
Option Strict Off
Option Explicit On
Imports TalBar
Imports System.Management
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports Microsoft.VisualBasic.Compatibility
Partial Public NotInheritable Class EFASTPrint2006

    Implements IDisposable
#Region "Constants, Private Variables and Event Declarations"
    ' New to 2005

    'Validate year

    'Draft header defaults

#End Region

#Region "Form Processing code that's overridden"
    ''' <summary>
    ''' Builds and saves the image for the page at PRINT_PAGEINDEX and returns True only when
    ''' SaveImageToCompressedTIFFile succeeds. Every failure path raises a process status event,
    ''' calls LogThis and traces a warning.
    ''' </summary>
    Private Function SaveImageEx(ByRef MyGraphics As Graphics, ByVal theJobNumber As Integer, ByRef _Barcode As TalBar.clsTalBarClass) As Boolean

        ' These start at zero. Everything below that reads MyFormID and MyPageNumber (the barcode
        ' test, the 1D content and the log names) reads them after GetPreLoadedFormImage has been
        ' called with them.
        Dim MyFormID, MyTemplateIndex, MyPageNumber As Integer
        Dim MyPageGraphics As Drawing.Graphics

        Dim MyPageImage As Drawing.Bitmap
        Dim ErrorString As String
        Dim RetCode As Integer
        Dim TWContent As String
        Dim TWImage As System.Drawing.Image
        Dim TalbarImage As System.Drawing.Image
        Dim CreatedBackground As Boolean = False

        Dim TheBackGroundDrawingImage As Drawing.Bitmap

        ' The printer margins are tripled and negated, so the background and page data are drawn
        ' shifted up and left. For example, a left margin of 25 gives -75.
        Dim theLeftMargin As Short = 0 - PRINTER_LeftMargin * 3
        Dim theTopMargin As Short = 0 - PRINTER_TopMargin * 3

        TheBackGroundDrawingImage = GetPreLoadedFormImage(MyFormID, MyPageNumber, MyTemplateIndex)

        ' This check runs before any bitmap is allocated, so the early return leaves nothing to
        ' dispose.
        If myIsValidFormID = False Then
            Me.RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, "Invalid form ID greater than 32. Print job cancelled.", Now.ToString, ePrintJobOutcome.InvalidFormID)
            Return False
        End If

        If TheBackGroundDrawingImage Is Nothing Then

            ' Page 2 of the system forms is the only case laid out landscape. Every other page
            ' without a preloaded background gets a portrait page.
            If (_Pages(PRINT_PAGEINDEX).FormID = FormTypes.SystemForms) And (_Pages(PRINT_PAGEINDEX).PageNumber = 2) Then
                myIsLandscapeOrientation = True
            Else
                myIsLandscapeOrientation = False
            End If

            If myIsLandscapeOrientation Then
                ' At the 300 dpi set below, 3300 by 2550 pixels is 11 by 8.5 inches, and the
                ' portrait size is the same page turned.
                TheBackGroundDrawingImage = New Drawing.Bitmap(3300, 2550)
            Else
                TheBackGroundDrawingImage = New Drawing.Bitmap(2550, 3300)
            End If

            ' A new Bitmap starts transparent, so it is filled white to give the page an opaque
            ' background.
            Dim rectDestRect As New Rectangle(0, 0, TheBackGroundDrawingImage.Width, TheBackGroundDrawingImage.Height)
            With Graphics.FromImage(TheBackGroundDrawingImage)
                .FillRectangle(Brushes.White, rectDestRect)
                .Dispose()
            End With
            ' CreatedBackground marks that the background was created here, so it is disposed at the
            ' end. A preloaded image is left to its owner.
            CreatedBackground = True
        End If

        MyPageImage = New Drawing.Bitmap(TheBackGroundDrawingImage.Width, TheBackGroundDrawingImage.Height)
        ' With PageUnit set to Document (1/300 inch), one drawing unit equals one pixel at this
        ' resolution. That is why all the coordinates below are plain pixel positions.
        MyPageImage.SetResolution(300, 300)
        MyPageGraphics = Graphics.FromImage(MyPageImage)
        MyPageGraphics.PageUnit = GraphicsUnit.Document
        ' Drawing at the negative margin offsets crops that much from the top and left of the
        ' background.
        MyPageGraphics.DrawImage(TheBackGroundDrawingImage, theLeftMargin, theTopMargin)
        'Draw corresponding page data here

        PaintPage(theJobNumber, PRINT_PAGEINDEX, MyPageGraphics, theLeftMargin, theTopMargin, False)

        ' A non-empty draft message replaces the barcodes entirely. Draft pages get the message
        ' text and no 2D or 1D barcode.
        If Me.m_strDraftMessage <> "" Then
            Dim sf As New System.Drawing.StringFormat
            ' Spans x 180 to 2370 and y 2500 to 3000 in document units, which is the lower part of
            ' a portrait page.
            Dim rectF1 As New System.Drawing.RectangleF(175 + 5, 2500, 2190, 500)
            Dim OurFont As System.Drawing.Font

            Try
                ' Font construction fails on an unusable name or size. The catch then falls back
                ' to the default draft font at size 16, so the message is always drawn.
                OurFont = New System.Drawing.Font(Me.m_strDraftFontName, Me.m_intDraftFontSize)
            Catch
                'If there's an error assume it's because the font they submitted wasn't valid
                'Set it to the default font and size
                OurFont = New System.Drawing.Font(m_def_DraftFontName, 16)

            End Try


            ' Set format of string.
            If Me.DraftAlignment = EFAST.DraftAlignmentValues.Center Then
                sf.Alignment = StringAlignment.Center
            ElseIf Me.DraftAlignment = EFAST.DraftAlignmentValues.RightJustify Then
                sf.Alignment = StringAlignment.Far
            Else
                sf.Alignment = StringAlignment.Near
            End If
            ' NoClip lets text that overflows the 500-unit-high rectangle still be drawn rather
            ' than cut off.
            sf.FormatFlags = StringFormatFlags.NoClip

            ' Draw string to screen.
            MyPageGraphics.DrawString(Me.m_strDraftMessage, OurFont, Brushes.Black, rectF1, sf)
            OurFont.Dispose()
            sf.Dispose()
            ' Pumps pending Windows messages so a host UI stays responsive while pages are
            ' rendered.
            System.Windows.Forms.Application.DoEvents()
        Else
            ' Barcodes are drawn only for form IDs below 32.
            If MyFormID < 32 Then
                ' The barcode text is cut to 1325 characters and null-terminated for the TalBar
                ' component.
                _Barcode.MessageBuffer2D = Left(BuildBarcodeString(PRINT_PAGEINDEX), 1325) & Chr(0)
                _Barcode.OutputOption = 1
                ' The file name is the same for every page, so each page overwrites the previous
                ' page's 2D barcode file.
                _Barcode.OutputFilename = IO.Path.Combine(Application.StartupPath, "BC417.WMF") & Chr(0)
                _Barcode.Preferences = &H10000

                RetCode = _Barcode.Print_2DBarcode()
                ' A return code of 0 means the WMF was written. Any other code is turned into a
                ' message by GetTalBarErrString, and the page carries on without a 2D barcode.
                If RetCode = 0 Then
                    Try
                        ' Image.FromFile keeps the file open until the image is disposed. The
                        ' dispose after both barcodes releases it before the next page rewrites
                        ' the file.
                        TalbarImage = System.Drawing.Image.FromFile(IO.Path.Combine(Application.StartupPath, "BC417.WMF"))

                        MyPageGraphics.DrawImage(TalbarImage, 225, 2505)

                    Catch ex As Exception
                        RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, "Unable to load 2D Barcode image: " & ex.Message, Now.ToString, ePrintJobOutcome.UnableToRender2DBarcodeSave)
                        ' The logged name has the form folder\FFPP_IIII. For example, form 5, page
                        ' 2 at index 7 gives 0502_0007.
                        LogThis("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to load 2D Barcode image: " & ex.Message)
                        If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                            Dim CallStack As New StackTrace(True)
                            Dim ThisFrame As StackFrame = CallStack.GetFrame(0)
                            TraceWrapper.TracePrintCom("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to load 2D Barcode image: " & ex.Message, TraceLevel.Warning, ThisFrame.GetMethod.Name)
                        End If
                    End Try
                Else
                    ErrorString = GetTalBarErrString(RetCode)
                    RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, ErrorString, Now.ToString, ePrintJobOutcome.UnableToRender2DBarcodeSave)
                    LogThis("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save 2 D barcode: " & ErrorString)
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim CallStack As New StackTrace(True)
                        Dim ThisFrame As StackFrame = CallStack.GetFrame(0)
                        TraceWrapper.TracePrintCom("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save 2 D barcode: " & ErrorString, TraceLevel.Warning, ThisFrame.GetMethod.Name)
                    End If
                End If

                ' Content is the two-digit form ID, characters 3 and 4 of VALID_YEAR, the vendor
                ' ID, the two-digit page number and a trailing "0". For example, form 5, page 1
                ' and a VALID_YEAR of "2006" give "05" & "06" & vendor & "01" & "0", which
                ' GenerateChecksum then processes.
                TWContent = Format(MyFormID, "00") & Mid(VALID_YEAR, 3, 2) & _VendorID & Format(MyPageNumber, "00") & "0"
                TWContent = GenerateChecksum(TWContent)
                _Barcode.MessageBuffer = TWContent
                _Barcode.OutputOption = 1
                _Barcode.HorizontalDPI = 300
                _Barcode.VerticalDPI = 300
                _Barcode.Preferences = &H18002
                _Barcode.OutputFilename = IO.Path.Combine(Application.StartupPath, "BC39.WMF") & Chr(0)
                ' Unlike Print_2DBarcode, this call returns a string: "0" on success, a
                ' one-character error code, or longer text that is reported as the message itself.
                ErrorString = _Barcode.Print_Barcode_Ex
                If ErrorString = "0" Then

                    Try
                        TWImage = Image.FromFile(IO.Path.Combine(Application.StartupPath, "BC39.WMF"))
                        ' The 1D barcode goes near the bottom of the page, below the 2D barcode's
                        ' position at y 2505. It is still drawn even if the 2D barcode failed.
                        MyPageGraphics.DrawImage(TWImage, 795, 2955)
                        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                            Dim CallStack As New StackTrace(True)
                            Dim ThisFrame As StackFrame = CallStack.GetFrame(0)
                            TraceWrapper.TracePrintCom("Drew 1D bar code image on bitmap.", TraceLevel.Verbose, ThisFrame.GetMethod.Name)
                        End If

                    Catch ex As Exception
                        RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, ex.Message & " in DrawPage", Now.ToString, ePrintJobOutcome.UnableToRender1DBarcodeSave)
                        LogThis("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to render to file img1DBarcode = Drawing.Image.FromFile: " & ex.Message)
                        If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                            Dim CallStack As New StackTrace(True)
                            Dim ThisFrame As StackFrame = CallStack.GetFrame(0)
                            TraceWrapper.TracePrintCom("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to render to file img1DBarcode = Drawing.Image.FromFile: " & ex.Message, TraceLevel.Warning, ThisFrame.GetMethod.Name)
                        End If
                    End Try

                ElseIf Len(ErrorString) = 1 Then
                    ' A single character is read as a numeric TalBar code and mapped to readable
                    ' text before it is reported.
                    ErrorString = GetTalBarErrString(CInt(ErrorString))
                    RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, ErrorString, Now.ToString, ePrintJobOutcome.UnableToRender1DBarcodeSave)
                    LogThis("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save 1 D barcode: " & ErrorString)
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim CallStack As New StackTrace(True)
                        Dim ThisFrame As StackFrame = CallStack.GetFrame(0)
                        TraceWrapper.TracePrintCom("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save 1 D barcode: " & ErrorString, TraceLevel.Warning, ThisFrame.GetMethod.Name)
                    End If
                Else
                    ' Longer return text is reported exactly as returned.
                    RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, ErrorString, Now.ToString, ePrintJobOutcome.UnableToRender1DBarcodeSave)
                    LogThis("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save 1 D barcode: " & ErrorString)
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim CallStack As New StackTrace(True)
                        Dim ThisFrame As StackFrame = CallStack.GetFrame(0)
                        TraceWrapper.TracePrintCom("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save 1 D barcode: " & ErrorString, TraceLevel.Warning, ThisFrame.GetMethod.Name)
                    End If

                End If
                ' Either image stays Nothing when its barcode was not produced or failed to load,
                ' so each is checked before disposal.
                If TalbarImage IsNot Nothing Then
                    TalbarImage.Dispose()
                End If
                If TWImage IsNot Nothing Then
                    TWImage.Dispose()
                End If
            End If
        End If
        ' An unset folder defaults to the Images subfolder of the startup path.
        If String.IsNullOrEmpty(Me.m_strImageLocation) Then
            Me.m_strImageLocation = Application.StartupPath & "\Images"
        End If

        'Make sure the target directory exists
        If Not Directory.Exists(Me.m_strImageLocation) Then
            Try
                ' CreateDirectory also creates any missing parent folders.
                Directory.CreateDirectory(Me.m_strImageLocation)
                If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                    Dim CallStack As New StackTrace(True)
                    Dim ThisFrame As StackFrame = CallStack.GetFrame(0)
                    TraceWrapper.TracePrintCom("Created folder " & Me.m_strImageLocation, TraceLevel.Verbose, ThisFrame.GetMethod.Name)
                End If
            Catch ex As Exception
                'if there's an error just use the startup folder
                Try
                    ' On failure the configured folder is replaced by the startup Images folder.
                    ' The change is kept in m_strImageLocation, so later pages use it too.
                    Me.m_strImageLocation = Application.StartupPath & "\Images"
                    Directory.CreateDirectory(Me.m_strImageLocation)
                Catch ex2 As Exception
                    ' Even when the fallback folder cannot be created, processing continues to the
                    ' save attempt below.
                    RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, ex2.Message, Now.ToString, ePrintJobOutcome.UnableToSaveImage)
                    LogThis("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save image file: " & ex2.Message)
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim CallStack As New StackTrace(True)
                        Dim ThisFrame As StackFrame = CallStack.GetFrame(0)
                        TraceWrapper.TracePrintCom("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: Unable to save image file: " & ex2.Message, TraceLevel.Warning, ThisFrame.GetMethod.Name)
                    End If
                End Try
            End Try
        End If

        Try

            ' The file name is not passed in, so SaveImageToCompressedTIFFile chooses it from the
            ' folder and the class state.
            If SaveImageToCompressedTIFFile(MyPageImage, Me.m_strImageLocation) Then
                ' Assigning the function name sets the return value. It stays False on the failure
                ' and exception paths.
                SaveImageEx = True
                LogThis("Saved Image: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & " " & Now.ToString)
                If TraceWrapper.DoTrace(TraceLevel.Info) Then
                    Dim CallStack As New StackTrace(True)
                    Dim ThisFrame As StackFrame = CallStack.GetFrame(0)
                    TraceWrapper.TracePrintCom("Saved Image: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & " " & Now.ToString, TraceLevel.Info, ThisFrame.GetMethod.Name)
                End If
            Else

                ' Covers a save that reports failure without throwing. Thrown errors are handled
                ' by the catch below with their own message.
                RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, "Unable to save image file", Now.ToString, ePrintJobOutcome.UnableToSaveImage)
                LogThis("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000"))
                If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                    Dim CallStack As New StackTrace(True)
                    Dim ThisFrame As StackFrame = CallStack.GetFrame(0)
                    TraceWrapper.TracePrintCom("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000"), TraceLevel.Warning, ThisFrame.GetMethod.Name)
                End If

            End If

        Catch ex As Exception
            RaiseProcessStatusEvent(theJobNumber.ToString, Me.ThePrintJobName, ex.Message, Now.ToString, ePrintJobOutcome.UnableToSaveImage)
            LogThis("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: " & ex.Message)
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim CallStack As New StackTrace(True)
                Dim ThisFrame As StackFrame = CallStack.GetFrame(0)
                TraceWrapper.TracePrintCom("UnableToSaveImage: " & Me.m_strImageLocation & "\" & Format(MyFormID, "00") & Format(MyPageNumber, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & "  Error: " & ex.Message, TraceLevel.Warning, ThisFrame.GetMethod.Name)
            End If

        End Try

        ' Only a background built here is disposed. A preloaded image is left to its owner so it
        ' can be reused for later pages.
        If CreatedBackground Then
            TheBackGroundDrawingImage.Dispose()
        End If
        ' The page bitmap and its Graphics are released on every path that reaches here, whether
        ' or not the save succeeded.
        MyPageImage.Dispose()
        MyPageGraphics.Dispose()

        ' Returns True only if the compressed TIFF save reported success.
        Return SaveImageEx

    End Function
#End Region
End Class
