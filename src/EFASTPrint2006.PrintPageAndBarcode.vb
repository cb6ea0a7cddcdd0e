' Prints a filing page by page and builds the 2D barcode text for each page. PD_PrintImage handles
' one PrintPage event per call: it prints an optional separator first, then one filing page per
' call through DrawPage. PrintImageCompressed goes through the same pages in a single loop with no
' Graphics. Both share PRINT_PAGEINDEX, myPrintSeparatorPage and _Pages, and both raise
' PagePrinted. GenerateBarcodeString turns a page's barcode fields into newline-separated text,
' and BuildBarcodeString or GetBarcodeString put m_strSysInfo in front of it; the smaller helpers
' resolve form images, barcode error names, encoders and image file names.
Option Strict On
Option Explicit On 

Imports System.Drawing.Text

Imports System.Drawing.Printing
Imports System.Drawing.Imaging
Imports System.Drawing.Imaging.ImageCodecInfo
Imports System
Imports System.Drawing
Imports System.Math
Imports System.Runtime.InteropServices

Imports Microsoft.Win32
Imports System.Management

Partial Public NotInheritable Class EFASTPrint2006

    '****************************************************************************************************************************
    '* This function actually formats the information to be printed on each page
    '*****************************************************************************************************************************
    Private Sub PD_PrintImage(ByVal Sender As Object, ByVal e As PrintPageEventArgs)
        'Given a graphics page, draws all of the text, etc on this page.  Assumes that the graphics device has been created and is passed to this subroutine.  Also, it is the responsibility of the calling subroutine to delete the graphics device. e is the printer page from the printing object.

        If myPrintSeparatorPage Then
            ' The separator takes up a whole PrintPage call. Clearing the flag sends the next call
            ' to the filing pages, and PRINT_PAGEINDEX is left unchanged, so the first filing page
            ' is still the next one drawn.
            PrintSeparator(Sender, e)
            myPrintSeparatorPage = False

            ' The page printed here was the separator, so the print engine must be told to call
            ' again for the filing pages.
            e.HasMorePages = True
            ' The index has not moved, so listeners get the index of the filing page about to
            ' print, not of a filing page already printed.
            RaiseEvent PagePrinted(PRINT_PAGEINDEX)

            ' Frame 0 of a new StackTrace is this method, so its name tags the trace entry; the
            ' frame is only built when Info tracing is on.
            If DoTrace(TraceLevel.Info) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("Printed page  =" & CStr(PRINT_PAGEINDEX), TraceLevel.Info, sf.GetMethod().Name)
            End If
        Else
            If DoTrace(TraceLevel.Info) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("Start Print Page =" & CStr(Now), TraceLevel.Info, sf.GetMethod().Name)
            End If

            ' Lets queued window messages run between pages, so a long job does not freeze the UI
            ' thread.
            System.Windows.Forms.Application.DoEvents()

            ' DrawPage draws the current page straight onto the printer Graphics; its Boolean
            ' result is not checked here, unlike in PrintImageCompressed.
            DrawPage(myPrintJobNumber, myCompressImage, PRINT_PAGEINDEX, True, False, e.Graphics)
            ' With _Pages.Count = 3, indexes 0 and 1 set HasMorePages, raise PagePrinted and
            ' advance, while index 2 ends the job. PagePrinted is not raised for the last page,
            ' and the index stays on it.
            If PRINT_PAGEINDEX = _Pages.Count - 1 Then
                e.HasMorePages = False

                If DoTrace(TraceLevel.Info) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TracePrintCom("No more pages to print in this filing.", TraceLevel.Info, sf.GetMethod().Name)
                End If
            Else
                e.HasMorePages = True
                If DoTrace(TraceLevel.Info) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TracePrintCom("Printed page = " & CStr(PRINT_PAGEINDEX) & " at " & CStr(Now) & vbNewLine, TraceLevel.Info, sf.GetMethod().Name)
                End If

                RaiseEvent PagePrinted(PRINT_PAGEINDEX)
                ' CShort keeps the index as a Short, so going past 32767 would raise an
                ' OverflowException.
                PRINT_PAGEINDEX = CShort(PRINT_PAGEINDEX + 1)
            End If
        End If
    End Sub
    '---------------------------------------------------------------------------------------------------------
    Private Function PrintImageCompressed() As Boolean
        Dim tmpBitmap As Bitmap
        Dim tmpRect As Rectangle
        Dim tmpGraphics As Graphics

        If myPrintSeparatorPage Then
            ' 2550 x 3300 pixels at 300 dpi is an 8.5 x 11 inch page, which matches the resolution
            ' set on the next line.
            tmpBitmap = New Bitmap(2550, 3300)
            tmpBitmap.SetResolution(300, 300)

            tmpRect = New Rectangle(0, 0, 2550, 3300)
            tmpGraphics = Graphics.FromImage(tmpBitmap)
            ' A new Bitmap starts out transparent, so it is painted white first to give the
            ' separator a paper background before anything is drawn on it.
            tmpGraphics.FillRectangle(Brushes.White, tmpRect)
            ' The Graphics is released before the bitmap is handed to the drawing and compression
            ' routines, which work on the bitmap itself.
            tmpGraphics.Dispose()

            DrawSeparatorPageOnBitmap(tmpBitmap)
            ' Unlike PD_PrintImage, this separator path raises no PagePrinted event and leaves
            ' PRINT_PAGEINDEX unchanged.
            RLECompressImageAndPrint(tmpBitmap, myPrintJobNumber)

            tmpBitmap.Dispose()
        End If

        'prints rest of pages now
        Do While True
            System.Windows.Forms.Application.DoEvents()
            ' The loop ends only through a Return. It returns False at the first page DrawPage
            ' fails on, and True once the last page has been drawn. Passing Nothing instead of a
            ' Graphics sends DrawPage down its compressed output path for myPrintJobNumber.
            If Not DrawPage(myPrintJobNumber, myCompressImage, PRINT_PAGEINDEX, True, False, Nothing) Then
                If DoTrace(TraceLevel.Error) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TracePrintCom("Unable to print compressed filing page.", TraceLevel.Error, sf.GetMethod().Name)
                End If
                Return False
            Else
                If PRINT_PAGEINDEX = _Pages.Count - 1 Then
                    If DoTrace(TraceLevel.Info) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TracePrintCom("Finished printing filing using compression.", TraceLevel.Info, sf.GetMethod().Name)
                    End If

                    Return True
                Else
                    If DoTrace(TraceLevel.Info) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TracePrintCom("Finished printing page = " & CStr(PRINT_PAGEINDEX) & " using compression.", TraceLevel.Info, sf.GetMethod().Name)
                    End If

                    RaiseEvent PagePrinted(PRINT_PAGEINDEX)
                    ' The last page is neither announced nor followed by an increment, just as in
                    ' PD_PrintImage.
                    PRINT_PAGEINDEX = CShort(PRINT_PAGEINDEX + 1)
                End If
            End If
        Loop

    End Function
    '-------------------------------------------------------------------------------------------------------------------------'
    'Generate and formats the 2d bar code data string for one specific page.
    Private Function GenerateBarcodeString(ByVal PageIndex As Integer) As String
        ' tmpStr collects the result. The function's own name is only used as scratch space for
        ' one formatted value, and the final Return decides what comes back.
        Dim tmpStr As String = ""
        Dim sField As Field
        Dim sTemplate As String = ""
        ' sIND holds the name of the field that opened the current numbered group. When it is
        ' empty, no group line is open.
        Dim sIND As String = ""
        Dim sEFINPart1 As String
        Dim sEFINPart2 As String
        Dim sEFINPart3 As String

        'get the current page
        Dim sPage As Page
        sPage = _Pages.Item(PageIndex)

        'Loop through every field, adding to the barcode as appropriate
        LogThis("Build 2D barcode data")
        ' Fields without InBarcode add nothing and do not close an open group line. A field whose
        ' name ends in a digit joins or opens a group line, a name ending in "IND" gets one
        ' indicator line, and any other field gets one line of its own.
        For FldIdx As Integer = 0 To sPage.Fields(myEFAST_DS).Count - 1

            LogThis("For Field - " & sPage.Fields(myEFAST_DS).ItemByIndex(FldIdx).FieldName)

            sField = sPage.Fields(myEFAST_DS).ItemByIndex(FldIdx)

            ' ** For each field, determine if it is in the barcode
            If sField.InBarcode Then
                '** Add the field value to the barcode
                If IsNumeric(Right(sField.FieldName, 1)) Or IsNumeric(Right(sField.FieldName, 2)) Then

                    If sIND <> "" Then
                        If IsNumeric(Right(sField.FieldName, 2)) Then
                            ' Two-digit suffixes are matched against a group opened by either a
                            ' one- or two-digit sibling. After sIND = "P9", the field "P10" gives
                            ' "P", which equals Left("P9", 1), so it stays on the same line.
                            If (Left(sField.FieldName, Len(sField.FieldName) - 2) = Left(sIND, Len(sIND) - 2)) Or (Left(sField.FieldName, Len(sField.FieldName) - 2) = Left(sIND, Len(sIND) - 1)) Then
                                'do nothing
                            Else
                                ' RTrim removes the trailing space separator left by value-mode
                                ' groups before the line is closed.
                                tmpStr = RTrim(tmpStr) & vbNewLine
                                sIND = ""
                            End If

                        Else
                            ' After sIND = "A1", the field "A2" compares "A" with "A" and stays on
                            ' the line, but "B1" compares "B" with "A" and starts a new line.
                            If Left(sField.FieldName, Len(sField.FieldName) - 1) <> Left(sIND, Len(sIND) - 1) Then
                                tmpStr = RTrim(tmpStr) & vbNewLine
                                sIND = ""
                            End If
                        End If
                    End If

                    If sIND = "" Then
                        ' A group whose first field name ends in "0" is in value mode, where each
                        ' value is followed by a space. Any other group is in checkbox mode, where
                        ' the values are run together.
                        If Right(sField.FieldName, 1) = "0" Then
                            sTemplate = " "
                        Else
                            sTemplate = ""
                        End If
                        sIND = sField.FieldName
                    End If
                    If sTemplate = "" Then
                        If sField.Value = "1" Or UCase(sField.Value) = "X" Then
                            If sField.FieldFormat <> "" Then
                                ' A ticked box adds its FieldFormat, or else the last character of
                                ' its name. If Q1 and Q3 are ticked and have no FieldFormat, the
                                ' line reads "13".
                                tmpStr = tmpStr & sField.FieldFormat & sTemplate
                            Else
                                tmpStr = tmpStr & Right(sField.FieldName, 1)
                            End If
                        Else
                            If sField.Value <> "" Then
                                'Checking for checkbox value by field name and checking for field without Check box format (X)

                                If (sField.Value = "1" Or UCase(sField.Value) = "X") And sField.DisplayFormat = "X" Then
                                    tmpStr = tmpStr & Right(sField.FieldName, 1)
                                Else

                                    If sField.DisplayFormat <> "X" Then
                                        If sField.DisplayFormat = "0##" Then
                                            GenerateBarcodeString = Trim(sField.Value)
                                            GenerateBarcodeString = GenerateBarcodeString.PadLeft(3, "0"c)
                                        ElseIf sField.DisplayFormat = "0#-#######" Then
                                            GenerateBarcodeString = Trim(sField.Value)
                                            GenerateBarcodeString = GenerateBarcodeString.PadLeft(9, "0"c)
                                        Else
                                            GenerateBarcodeString = sField.Value
                                        End If

                                        tmpStr = tmpStr & GenerateBarcodeString
                                    End If

                                End If
                            End If
                            ' If the page's last field is processed here, its line is closed at
                            ' once. The check after the loop still adds a newline in every other
                            ' case.
                            If FldIdx = sPage.Fields(myEFAST_DS).Count - 1 Then
                                tmpStr = tmpStr & vbNewLine
                            End If
                        End If

                    Else
                        ' An "MM" field in a value-mode group reads this field and the next two as
                        ' month, day and year. The values 3, 7 and 2006 give "03", then "0307",
                        ' then "20060307", a year-first line. CInt raises an exception for a value
                        ' that is not numeric.
                        If sField.FieldFormat = "MM" Then
                            Dim M As String
                            M = ""
                            If sField.Value <> "" Then
                                M = Format(CInt(sField.Value), "00")
                            End If
                            ' This line and the one for FldIdx + 2 depend on the two fields right
                            ' after the "MM" field being the day and the year.
                            If sPage.Fields(myEFAST_DS).ItemByIndex(FldIdx + 1).Value <> "" Then
                                M = M & Format(CInt(sPage.Fields(myEFAST_DS).ItemByIndex(FldIdx + 1).Value), "00")
                            End If
                            If sPage.Fields(myEFAST_DS).ItemByIndex(FldIdx + 2).Value <> "" Then
                                M = Format(CInt(sPage.Fields(myEFAST_DS).ItemByIndex(FldIdx + 2).Value), "0000") & M
                            End If
                            If M <> "" Then
                                tmpStr = tmpStr & M & vbNewLine
                            Else
                                tmpStr = tmpStr & vbNewLine
                            End If

                            ' Changing a For variable is allowed in Visual Basic, and Next then
                            ' adds one more, so the day and year fields are skipped and processing
                            ' goes on at FldIdx + 3. Both group variables are reset because the
                            ' date line is already closed.
                            FldIdx = FldIdx + 2
                            sIND = ""
                            sTemplate = ""
                        Else
                            If sField.DisplayFormat = "0##" Then
                                GenerateBarcodeString = Trim(sField.Value)
                                GenerateBarcodeString = GenerateBarcodeString.PadLeft(3, "0"c)
                            ElseIf sField.DisplayFormat = "0#-#######" Then
                                GenerateBarcodeString = Trim(sField.Value)
                                GenerateBarcodeString = GenerateBarcodeString.PadLeft(9, "0"c)
                            Else
                                GenerateBarcodeString = sField.Value
                            End If

                            ' In value mode, sTemplate is the single space that separates one
                            ' value from the next on the group line.
                            tmpStr = tmpStr & GenerateBarcodeString & sTemplate
                        End If
                    End If

                ElseIf Right(sField.FieldName, 3) = "IND" Then
                    ' An indicator always starts on a fresh line, so any open group line is closed
                    ' first.
                    If sIND <> "" Then tmpStr = tmpStr & vbNewLine
                    sIND = ""
                    If sField.DisplayFormat = "X" Then
                        If sField.Value = "1" Or UCase(sField.Value) = "X" Then
                            tmpStr = tmpStr & "1" & vbNewLine
                        Else
                            tmpStr = tmpStr & vbNewLine
                        End If

                    ElseIf UCase(sField.DisplayFormat) = "Y/N" Then
                        ' In a Y/N indicator, "Y" and "1" both become "1", and "N" and "2" both
                        ' become "2". Anything else, including an empty value, leaves an empty
                        ' line so that the line count stays fixed.
                        Select Case sField.Value
                            Case "Y"
                                tmpStr = tmpStr & "1" & vbNewLine
                            Case "1"
                                tmpStr = tmpStr & sField.Value & vbNewLine
                            Case "N"
                                tmpStr = tmpStr & "2" & vbNewLine
                            Case "2"
                                tmpStr = tmpStr & sField.Value & vbNewLine
                            Case Else
                                tmpStr = tmpStr & vbNewLine
                        End Select

                    ElseIf (sField.DisplayFormat = "" Or InStr(UCase(sField.DisplayFormat), UCase(sField.Value)) > 0) And sField.Value <> "" Then
                        If sField.DisplayFormat = "0##" Then
                            GenerateBarcodeString = Trim(sField.Value)
                            GenerateBarcodeString = GenerateBarcodeString.PadLeft(3, "0"c)
                        ElseIf sField.DisplayFormat = "0#-#######" Then
                            GenerateBarcodeString = Trim(sField.Value)
                            GenerateBarcodeString = GenerateBarcodeString.PadLeft(9, "0"c)
                        Else
                            GenerateBarcodeString = sField.Value
                        End If
                        tmpStr = tmpStr & GenerateBarcodeString & vbNewLine
                    Else
                        tmpStr = tmpStr & vbNewLine
                    End If
                Else
                    If sIND <> "" Then
                        ' Only a group opened by a name ending in a digit is closed here, before
                        ' the plain field writes its own line.
                        If IsNumeric(Right(sIND, 1)) Then
                            tmpStr = tmpStr & vbNewLine
                            sIND = ""
                        End If
                    End If
                    If Not sPage Is Nothing Then
                        'Handle ELF 2295 separately
                        If sPage.Fields(myEFAST_DS).ItemByIndex(FldIdx).FieldELFNumber <> 2295 Then
                            If sField.DisplayFormat = "0##" Then
                                GenerateBarcodeString = Trim(sField.Value)
                                GenerateBarcodeString = GenerateBarcodeString.PadLeft(3, "0"c)
                            ElseIf sField.DisplayFormat = "0#-#######" Then
                                GenerateBarcodeString = Trim(sField.Value)
                                GenerateBarcodeString = GenerateBarcodeString.PadLeft(9, "0"c)
                            Else
                                GenerateBarcodeString = sField.Value
                            End If
                            tmpStr = tmpStr & GenerateBarcodeString & vbNewLine
                        Else
                            GenerateBarcodeString = sField.Value
                            ' For field number 2295, the value is split into three parts, and only
                            ' the second part goes into the barcode.
                            GetSchedBPageEFIN2295Fields(GenerateBarcodeString, sEFINPart1, sEFINPart2, sEFINPart3)
                            tmpStr = tmpStr & sEFINPart2 & vbNewLine
                        End If
                    Else
                        If sField.DisplayFormat = "0##" Then
                            GenerateBarcodeString = Trim(sField.Value)
                            GenerateBarcodeString = GenerateBarcodeString.PadLeft(3, "0"c)
                        ElseIf sField.DisplayFormat = "0#-#######" Then
                            GenerateBarcodeString = Trim(sField.Value)
                            GenerateBarcodeString = GenerateBarcodeString.PadLeft(9, "0"c)
                        Else
                            GenerateBarcodeString = sField.Value
                        End If
                        tmpStr = tmpStr & GenerateBarcodeString & vbNewLine
                    End If
                End If
            End If
        Next FldIdx

        sPage = Nothing

        LogThis("Done with 2D")

        ' This guarantees exactly one trailing newline with no spaces before it. An empty result
        ' becomes a lone newline.
        If Right(tmpStr, 2) <> vbNewLine Then
            tmpStr = RTrim(tmpStr) & vbNewLine
        End If


        'Add the eight ASCII extended character NULL character (http://www.asciitable.com/ - no. 000)
        If DoTrace(TraceLevel.Info) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TracePrintCom("2d Barcode string = " & tmpStr, TraceLevel.Info, sf.GetMethod().Name)
        End If

        tmpStr = tmpStr & Chr(0)

        Return tmpStr
    End Function
    ''' <summary>
    ''' Builds the full barcode text. System info goes in front when the combined length stays below
    ''' 1325 characters, and short results are padded with spaces to 1000 characters.
    ''' </summary>
    Private Function BuildBarcodeString(ByVal PageIndex As Integer) As String
        'get the 2d bar code data.
        BuildBarcodeString = GenerateBarcodeString(PageIndex)

        ' A 400-character barcode with 200 characters of system info gives 600, so the system info
        ' is kept. At 1200 plus 200 the total reaches 1400, so four blank lines (8 characters)
        ' take its place.
        If Len(BuildBarcodeString) + Len(m_strSysInfo) < 1325 Then
            BuildBarcodeString = m_strSysInfo & BuildBarcodeString
        Else
            BuildBarcodeString = vbNewLine & vbNewLine & vbNewLine & vbNewLine & BuildBarcodeString
        End If

        ' The padding comes after the NUL that GenerateBarcodeString appends. A 600-character
        ' string gets 400 spaces, and strings of 1000 characters or more are left as they are.
        If Len(BuildBarcodeString) < 1000 Then BuildBarcodeString = BuildBarcodeString & Space(1000 - Len(BuildBarcodeString))

        If DoTrace(TraceLevel.Info) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)

            TracePrintCom("Barcode string = " & BuildBarcodeString, TraceLevel.Info, sf.GetMethod().Name)
        End If
    End Function
    ''' <summary>
    ''' Unlike BuildBarcodeString, this always puts m_strSysInfo in front, with no length limit and
    ''' no padding.
    ''' </summary>
    Public Function GetBarcodeString(ByVal PageIndex As Integer) As String
        'get the 2d bar code data.
        GetBarcodeString = GenerateBarcodeString(PageIndex)
        GetBarcodeString = m_strSysInfo & GetBarcodeString

        If DoTrace(TraceLevel.Info) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)

            TracePrintCom("Barcode string = " & GetBarcodeString, TraceLevel.Info, sf.GetMethod().Name)
        End If
    End Function
    'Retrieves form image 
    Private Function GetPreLoadedFormImage(ByRef iFormID As Integer, ByRef iPageNum As Integer, ByRef iIndex As Integer) As Bitmap

        ' The form comes from the page at PRINT_PAGEINDEX, not from a parameter. All three ByRef
        ' arguments are outputs for the caller.
        iFormID = _Pages.Item(PRINT_PAGEINDEX).FormID

        'Validate form ID
        If iFormID <= 32 Then
            ' Any ID of 32 or less counts as valid, including zero and negatives. Above 32, the
            ' page number and template index outputs are left unchanged.
            myIsValidFormID = True
        Else
            myIsValidFormID = False
            If DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("FormID greater than 32.  Invalid Form ID.", TraceLevel.Error, sf.GetMethod().Name)
            End If
            Return Nothing
        End If

        Dim strPreLoadedFormImage As String

        iPageNum = _Pages.Item(PRINT_PAGEINDEX).PageNumber
        iIndex = _Pages.Item(PRINT_PAGEINDEX).TemplateIndex
        ' ID 32 is valid but has no preloaded image, so it falls through to Nothing. Form 5, page
        ' 2 looks up the name "F5P2".
        If iFormID < 32 Then
            strPreLoadedFormImage = "F" & iFormID.ToString & "P" & iPageNum.ToString
            If DoTrace(TraceLevel.Info) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TracePrintCom("Loaded form image " & strPreLoadedFormImage, TraceLevel.Info, sf.GetMethod().Name)
            End If
            Return GetBitmapJIT(strPreLoadedFormImage)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the enum member's name for a known TalBar error code, and "Unknown BarCode Error"
    ''' for any other value.
    ''' </summary>
    Private Function GetTalBarErrString(ByVal ErrCode As Integer) As String

        If DoTrace(TraceLevel.Info) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TracePrintCom("Getting talbar 2D error code string for error code = " & CStr(ErrCode), TraceLevel.Info, sf.GetMethod().Name)
        End If

        Select Case ErrCode
            Case eTalBarErrCode.TALErr_UnknownError
                GetTalBarErrString = "TALErr_UnknownError"
            Case eTalBarErrCode.TALErr_InvalidMsgLen
                GetTalBarErrString = "TALErr_InvalidMsgLen"
            Case eTalBarErrCode.TALErr_InvalidCommentLen
                GetTalBarErrString = "TALErr_InvalidCommentLen"
            Case eTalBarErrCode.TALErr_InvalidSupplement
                GetTalBarErrString = "TALErr_InvalidSupplement"
            Case eTalBarErrCode.TALErr_InvalidSupplementLen
                GetTalBarErrString = "TALErr_InvalidSupplementLen"
            Case eTalBarErrCode.TALErr_InvalidBarWidth
                GetTalBarErrString = "TALErr_InvalidBarWidth"
            Case eTalBarErrCode.TALErr_InvalidBarWidthReduction
                GetTalBarErrString = "TALErr_InvalidBarWidthReduction"
            Case eTalBarErrCode.TALErr_InvalidHeight
                GetTalBarErrString = "TALErr_InvalidHeight"
            Case eTalBarErrCode.TALErr_InvalidColor
                GetTalBarErrString = "TALErr_InvalidColor"
            Case eTalBarErrCode.TALErr_InvalidOrientation
                GetTalBarErrString = "TALErr_InvalidOrientation"
            Case eTalBarErrCode.TALErr_InvalidNarrowToWideRatio
                GetTalBarErrString = "TALErr_InvalidNarrowToWideRatio"
            Case eTalBarErrCode.TALErr_InvalidFontSize
                GetTalBarErrString = "TALErr_InvalidFontSize"
            Case eTalBarErrCode.TALErr_BarCodeTooLarge
                GetTalBarErrString = "TALErr_BarCodeTooLarge"
            Case eTalBarErrCode.TALErr_InvalidPrinterResolution
                GetTalBarErrString = "TALErr_InvalidPrinterResolution"
            Case eTalBarErrCode.TALErr_MissingFileName
                GetTalBarErrString = "TALErr_MissingFileName"
            Case eTalBarErrCode.TALErr_UnableToCreateMetafile
                GetTalBarErrString = "TALErr_UnableToCreateMetafile"
            Case eTalBarErrCode.TALErr_InvalidDeviceContext
                GetTalBarErrString = "TALErr_InvalidDeviceContext"
            Case eTalBarErrCode.TALErr_InvalidOutputOption
                GetTalBarErrString = "TALErr_InvalidOutputOption"
            Case Else
                GetTalBarErrString = "Unknown BarCode Error"
        End Select
    End Function
    '-------------------------------------------------------------------------------------------------------------------------'
    Private Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo

        Dim j As Integer
        Dim encoders() As ImageCodecInfo
        ' The search goes through the installed GDI+ encoders in order, looking for an exact,
        ' case-sensitive MimeType match such as "image/tiff". Nothing is returned when none
        ' matches.
        encoders = ImageCodecInfo.GetImageEncoders()

        For j = 0 To encoders.Length - 1
            If encoders(j).MimeType = mimeType Then
                Return encoders(j)
            End If
        Next j

        Return Nothing
    End Function
    ''' <summary>
    ''' The name is built only while myImageFileName is empty, so once set it is kept.
    ''' myImageFileName must not be Nothing, because .Length is read on it.
    ''' </summary>
    Private Sub SetImageFileName()
        If Not myImageFileName.Length > 0 Then
            ' An empty location is filled in first, so the combined path always has a directory
            ' part.
            If m_strImageLocation Is Nothing OrElse m_strImageLocation.Length = 0 Then SetDefaultImageLocation()

            If myPrintJobName Is Nothing OrElse myPrintJobName.Length = 0 Then
                myImageFileName = IO.Path.Combine(m_strImageLocation, "Default.TIF")
                Exit Sub
            End If

            ' A job named J1 gives the name J1.TIF in the image location. A missing job name gives
            ' Default.TIF instead.
            myImageFileName = IO.Path.Combine(m_strImageLocation, myPrintJobName & ".TIF")
        End If
    End Sub
    ''' <summary>
    ''' Unlike SetImageFileName, this builds a fresh name on every call and caches nothing.
    ''' </summary>
    Private Function GetTmpFileName() As String
        Dim tmpImageFileName As String = ""

        If m_strImageLocation Is Nothing OrElse m_strImageLocation.Length = 0 Then SetDefaultImageLocation()

        ' The parts are joined with a literal backslash, and no extension is added. A job named J1
        ' gives the location followed by "\J1_tmp", and an empty job name gives the location
        ' followed by "\_tmp".
        tmpImageFileName = m_strImageLocation & "\" & myPrintJobName & "_tmp"
        GetTmpFileName = tmpImageFileName
    End Function
End Class
