' Paints one page of a print job onto a GDI+ Graphics surface. PaintPage first draws a watermark,
' then the formatted value of each non-fixed field in its box, then the page header and footer,
' and finally logs the image name. DrawWatermark must run before the header and footer are drawn,
' because it can replace them with warning text. Multi-line system-form text goes through
' DrawStringSystemForm, and SetPrintPageSettings picks the tray and orientation for the page at
' PRINT_PAGEINDEX. Errors surface through RaiseMessage, which raises the Message event, and
' through trace output gated by trace level.
Partial Public NotInheritable Class EFASTPrint2006

#Region "Events"

#End Region

#Region "Private Fields"

    Private Const m_def_DraftFontSize As Integer = 10

#End Region

#Region "Private Methods"

#Region "Generate Check Sum"

    ''' <summary>
    ''' Appends one check character to sBarcode and returns the result. The check value is the sum
    ''' of each character's table position, reduced modulo 43.
    ''' </summary>
    Private Function GenerateChecksum(ByVal sBarcode As String) As String

        On Error GoTo Err_Block

        Dim iCount As Int32
        Dim iWChk As Int32
        ' The value of a character is its index in this table. A character not found in the table
        ' adds nothing to the sum.
        Dim sChkCD() As String

        '    /* B series second check digit table */
        ReDim sChkCD(42)
        '    /* 43 characters encode between 0 and 42 */
        sChkCD(0) = "0"
        sChkCD(1) = "1"
        sChkCD(2) = "2"
        sChkCD(3) = "3"
        sChkCD(4) = "4"
        sChkCD(5) = "5"
        sChkCD(6) = "6"
        sChkCD(7) = "7"
        sChkCD(8) = "8"
        sChkCD(9) = "9"
        sChkCD(10) = "A"
        sChkCD(11) = "B"
        sChkCD(12) = "C"
        sChkCD(13) = "D"
        sChkCD(14) = "E"
        sChkCD(15) = "F"
        sChkCD(16) = "G"
        sChkCD(17) = "H"
        sChkCD(18) = "I"
        sChkCD(19) = "J"
        sChkCD(20) = "K"
        sChkCD(21) = "L"
        sChkCD(22) = "M"
        sChkCD(23) = "N"
        sChkCD(24) = "O"
        sChkCD(25) = "P"
        sChkCD(26) = "Q"
        sChkCD(27) = "R"
        sChkCD(28) = "S"
        sChkCD(29) = "T"
        sChkCD(30) = "U"
        sChkCD(31) = "V"
        sChkCD(32) = "W"
        sChkCD(33) = "X"
        sChkCD(34) = "Y"
        sChkCD(35) = "Z"
        sChkCD(36) = "-"
        sChkCD(37) = "."
        sChkCD(38) = " "
        sChkCD(39) = "$"
        sChkCD(40) = "/"
        sChkCD(41) = "+"
        sChkCD(42) = "%"

        Dim i As Integer
        ' Worked example: for "A1", A is at index 10 and 1 is at index 1, so iWChk is 11 and "B"
        ' is appended, giving "A1B". The inner Exit For stops at the first match, and each index
        ' holds a distinct character.
        For iCount = 1 To Len(sBarcode)
            For i = 0 To 42
                If Mid$(sBarcode, iCount, 1) = sChkCD(i) Then
                    iWChk = iWChk + i
                    Exit For
                End If
            Next i
        Next iCount

        ' Sums of 0 to 42 already index the table. A sum of 43 becomes 0, so "0" is appended.
        If iWChk > 42 Then iWChk = iWChk Mod 43

        sBarcode = sBarcode & sChkCD(iWChk)
        Return sBarcode

' On any runtime error the message is raised and traced. No Return runs on this path, so the
' function returns Nothing.
Err_Block:
        RaiseMessage(Err.Number, Err.Description)
        If TraceWrapper.DoTrace(TraceLevel.Warning) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TraceWrapper.TracePrintCom("Error generating checksums: " & Err.Description, TraceLevel.Warning, sf.GetMethod.Name)
        End If
    End Function

#End Region


#Region "Raise Message"
    ''' <summary>
    ''' Stores the number and description in the instance fields, then raises Message with the
    ''' MsgNum and MsgDesc values. Any exception raised while doing so is swallowed, so callers
    ''' never see a failure from reporting.
    ''' </summary>
    Friend Sub RaiseMessage(ByVal iMsgNum As Integer, ByVal sMsgDesc As String)

        Try
            ' assume an error is stored internally

            m_MsgDesc = sMsgDesc
            m_MsgNum = iMsgNum
            RaiseEvent Message(MsgNum, MsgDesc)
        Catch ex As Exception
            ' if string is incorrect no need to report it.
        End Try
    End Sub

    ''' <summary>
    ''' Expects a two-element array of {number, description}. Arrays of any other size are ignored.
    ''' A number that CShort cannot convert throws, and that exception is swallowed, so nothing is
    ''' raised. Unlike the other overload, it does not update m_MsgNum or m_MsgDesc.
    ''' </summary>
    Friend Sub RaiseMessage(ByVal ErrorConst() As String)
        Try
            Dim errDesc As String
            Dim errNum As Short
            If UBound(ErrorConst) = 1 Then
                errNum = CShort(ErrorConst(0))
                errDesc = ErrorConst(1)
                RaiseEvent Message(errNum, errDesc)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Public entry point to the array overload, for callers outside the assembly.
    ''' </summary>
    Public Sub RaiseMessagePub(ByVal ErrorConst() As String)
        Call RaiseMessage(ErrorConst)
    End Sub
#End Region

#Region "GetVal"

    ''' <summary>
    ''' Returns the longest leading prefix of sString that IsNumeric accepts, converted through Val.
    ''' Example: for "12AB" the prefix "12A" fails at iCount 3, so the result is "12". If the first
    ''' character is not numeric, Val("") gives "0". An empty input assigns nothing, so the result
    ''' is Nothing.
    ''' </summary>
    Private Function GetVal(ByVal sString As String) As String

        Dim iCount As Integer
        Dim bTrouble As Boolean = False
        If Len(sString) > 0 Then
            For iCount = 1 To Len(sString)
                If Not IsNumeric(Microsoft.VisualBasic.Left$(sString, iCount)) Then
                    GetVal = Val(Microsoft.VisualBasic.Left$(sString, iCount - 1))
                    Exit Function
                End If
            Next
            ' Reached only when every prefix, including the whole string, was numeric.
            GetVal = Val(sString).ToString
        End If
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TraceWrapper.TracePrintCom("GetVal", TraceLevel.Verbose, sf.GetMethod.Name)
        End If

    End Function

#End Region


#Region "DrawCopyOnlyWatermark"

    ''' <summary>
    ''' Draws "COPY ONLY" three times in a black 30% hatch on forms with FormID up to 30. It returns
    ''' False only when there is no Graphics object, which the caller treats as a drawing failure.
    ''' </summary>
    Private Function DrawCopyOnlyWatermark(ByRef e As System.Drawing.Graphics, ByVal PageIndex As Int32, ByVal isCompression As Boolean) As Boolean

        If e Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Graphics is nothing in draw copy watermark.", TraceLevel.Error, sf.GetMethod.Name)
            End If
            Return False
        End If
        ' Returning True when the watermark is switched off keeps PaintPage from logging an error.
        If Not myDoPrintCopyOnlyWaterMark Then
            Return True
        End If
        Dim myFont As Font
        Dim myFormat As StringFormat
        Dim myRectf As RectangleF
        Dim myBrush As Drawing2D.HatchBrush
        If _Pages.Item(PageIndex).FormID <= 30 Then
            myBrush = New Drawing2D.HatchBrush(Drawing2D.HatchStyle.Percent30, Color.Black, Color.Transparent)
            myFormat = New StringFormat
            myFont = New Font("Courier New", 60)
            myFormat.Alignment = StringAlignment.Near

            ' The three bands start at y 400, 1200 and 2000. Each is 2550 wide and the font height
            ' plus 500 tall, and the text is left-aligned in it.
            myRectf = New RectangleF(200, 400, 2550, myFont.Height + 500)
            e.DrawString("COPY  ONLY", myFont, myBrush, myRectf, myFormat)

            myRectf = New RectangleF(200, 1200, 2550, myFont.Height + 500)
            e.DrawString("COPY ONLY", myFont, myBrush, myRectf, myFormat)

            myRectf = New RectangleF(200, 2000, 2550, myFont.Height + 500)
            e.DrawString("COPY ONLY", myFont, myBrush, myRectf, myFormat)
            myFont.Dispose()
            myFormat.Dispose()
            myBrush.Dispose()
        End If

        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TraceWrapper.TracePrintCom("Draw Copy Only Watermark.", TraceLevel.Verbose, sf.GetMethod.Name)
        End If
        Return True
    End Function

#End Region

#Region "DrawWaterMark"
    ''' <summary>
    ''' Marks pages of forms with FormID up to 30 as uncertified when their lock entry in
    ''' maryFormLock is False. Returns False only when there is no Graphics object.
    ''' </summary>
    Private Function DrawWatermark(ByRef e As System.Drawing.Graphics, ByVal PageIndex As Int32, ByVal isCompression As Boolean) As Boolean

        If e Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Graphics is nothing in draw watermark.", TraceLevel.Error, sf.GetMethod.Name)
            End If
            Return False
        End If

        Dim myBrush As New Drawing2D.HatchBrush(Drawing2D.HatchStyle.Percent30, Color.LightGray, Color.Transparent)
        If _Pages.Item(PageIndex).FormID <= 30 Then

            ' The lock array is indexed by half the FormID, so more than one FormID can map to the
            ' same lock entry.
            If maryFormLock(_Pages.Item(PageIndex).FormID / 2) = False Then
                Dim myFont As Font
                If isCompression Then
                    myFont = New Font("Courier New", 60, FontStyle.Bold)
                Else
                    myFont = New Font("Courier New", 60)
                End If
                ' Bold is used in compression mode. Both variants draw at the same three y
                ' positions used by the copy-only watermark.
                e.DrawString("Not Certified", myFont, myBrush, 200, 400)
                e.DrawString("Not Certified", myFont, myBrush, 200, 1200)
                e.DrawString("Not Certified", myFont, myBrush, 200, 2000)
                ' PaintPage draws the header and footer after this call, so these replacement
                ' strings are what actually print on an uncertified page.
                _Pages.Item(PageIndex).PageHeader = "THIS IS NOT A VALID EFAST FORM"
                _Pages.Item(PageIndex).PageFooter = "THIS IS NOT A VALID EFAST FORM"
                myFont.Dispose()
            End If
        End If
        ' The brush is created before the FormID test, so it is disposed on every path that gets
        ' past the null check.
        myBrush.Dispose()

        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TraceWrapper.TracePrintCom("Draw watermark.", TraceLevel.Verbose, sf.GetMethod.Name)
        End If
        Return True
    End Function

#End Region


    '''
    '''     the function loops on every field in each page in a speific pack.
    '''     Fox each not FixedData field it will write it's value on the graphic using specified fonts and on the coordinates.
    '''     
    '''     This function is a little bit complecated.
    '''     it has special cases for most of it's display format.
    '''     So be careful when tring to change it.
    '''
    ''' <param name="LeftMarginAdjust">adjusts the x1 and x2 coordinate to the values on the printer.</param>
    ''' <param name="TopMarginAdjust">adjusts the y1 and y2 coordinate to the values on the printer.</param>
    Private Sub PaintPage(ByVal theJobNumber As Integer, ByVal PageIndex As Int32, ByRef e As System.Drawing.Graphics, ByVal LeftMarginAdjust As Int16, ByVal TopMarginAdjust As Int16, ByVal isCompression As Boolean)

        ' The order of work is: watermark, then field values, then header and footer, then the log
        ' entry. The header and footer must come after the watermark because the watermark can
        ' rewrite them.
        Dim myField As Field
        Dim myFont As Font
        Dim footerTop As Single
        Dim myFormat As StringFormat
        Dim headerTop As Single
        Dim myRectf As RectangleF
        Dim imageText As String
        Dim footerLines() As String
        Dim footerSplitPos As Long
        Dim pageHeaderWidth As Long
        Try
            ' One StringFormat is shared by every field on the page. Alignment and flags are reset
            ' for each field before use, and the same instance also centers the header and footer.
            myFormat = New StringFormat
            If TraceWrapper.DoTrace(TraceLevel.Info) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Begin paint page", TraceLevel.Info, sf.GetMethod.Name)
            End If
            ' When images are being saved and copy-only marking is on, the copy-only watermark
            ' replaces the Not Certified check. Otherwise DrawWatermark runs. A failed watermark
            ' is only traced, and painting continues.
            If gblnSaveImages And myDoPrintCopyOnlyWaterMark Then
                If Not (DrawCopyOnlyWatermark(e, PageIndex, isCompression)) Then
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim stn As New StackTrace(True)
                        Dim sfn As StackFrame = stn.GetFrame(0)
                        TraceWrapper.TracePrintCom("Unable to draw COPY ONLY watermark.", TraceLevel.Error, sfn.GetMethod.Name)
                    End If
                End If
            ElseIf Not (DrawWatermark(e, PageIndex, isCompression)) Then
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim stn As New StackTrace(True)
                    Dim sfn As StackFrame = stn.GetFrame(0)
                    TraceWrapper.TracePrintCom("Unable to draw Not Certified watermark.", TraceLevel.Error, sfn.GetMethod.Name)
                End If
            End If

            For Each myField In _Pages.Item(PageIndex).Fields(myEFAST_DS)
                Dim FieldText As String
                ' Fields with an empty value, and fields marked FixedData, are not drawn at all.
                If myField.Value.Length > 0 And myField.FixedData = False Then
                    ' Numeric fields are right-aligned (Far) in their box; all other fields are
                    ' left-aligned (Near).
                    If UCase(myField.FieldType) = "NUMERIC" Then
                        myFormat.Alignment = StringAlignment.Far
                    Else
                        myFormat.Alignment = StringAlignment.Near
                    End If
                    If Me.Pages.Item(PageIndex).FormID = FormTypes.ScheduleA Then
                        ' On Schedule A, a field whose name contains NAIC and whose leading
                        ' numeric part is zero prints as "00000", right-aligned. Example: "0ABC"
                        ' gives GetVal "0", so "00000" is printed.
                        If InStr(UCase(myField.FieldName), "NAIC") > 0 And Double.Parse(GetVal(myField.Value)) = 0.0 Then
                            FieldText = "00000"
                            myFormat.Alignment = StringAlignment.Far

                        Else
                            ' EPFormat receives the shared StringFormat, so the alignment chosen
                            ' above is the one in effect when it formats the value.
                            FieldText = EPFormat(myField.Value, myField.DisplayFormat, _
                                 myField.DisplayLength, myField.FieldLength, _
                                 myFormat, myField.FieldFormat)

                            If FieldText Is Nothing OrElse FieldText.Length = 0 Then
                                If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                                    Dim st As New StackTrace(True)
                                    Dim sf As StackFrame = st.GetFrame(0)
                                    TraceWrapper.TracePrintCom("Empty field text.", TraceLevel.Warning, sf.GetMethod.Name)
                                End If
                            End If
                        End If
                    Else

                        If Not myField Is Nothing Then

                            ' Field 2295 is split by GetSchedBPageEFIN2295Fields. Only the form
                            ' part is printed; the barcode and DOL file parts are not used here.
                            If myField.FieldELFNumber <> 2295 Then
                                If Not myField.Value Is Nothing Then
                                    FieldText = EPFormat(myField.Value, myField.DisplayFormat, _
                                         myField.DisplayLength, myField.FieldLength, _
                                         myFormat, myField.FieldFormat)
                                Else
                                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                                        Dim st As New StackTrace(True)
                                        Dim sf As StackFrame = st.GetFrame(0)
                                        TraceWrapper.TracePrintCom("No Field text in Draw Page.", TraceLevel.Warning, sf.GetMethod.Name)
                                    End If
                                    FieldText = EPFormat("", myField.DisplayFormat, _
                                             myField.DisplayLength, myField.FieldLength, _
                                             myFormat, myField.FieldFormat)

                                End If
                            Else
                                Dim sEFINForm As String
                                Dim sEFINBarcode As String
                                Dim sEFINDOLFile As String
                                Dim sStart As String = myField.Value
                                GetSchedBPageEFIN2295Fields(sStart, sEFINForm, sEFINBarcode, sEFINDOLFile)
                                FieldText = EPFormat(sEFINForm, myField.DisplayFormat, _
                                              myField.DisplayLength, myField.FieldLength, _
                                              myFormat, myField.FieldFormat)


                            End If

                            If FieldText Is Nothing OrElse FieldText.Length = 0 Then
                                If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                                    Dim st As New StackTrace(True)
                                    Dim sf As StackFrame = st.GetFrame(0)
                                    TraceWrapper.TracePrintCom("Empty field text.", TraceLevel.Warning, sf.GetMethod.Name)
                                End If
                            End If

                        Else

                            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                                Dim st As New StackTrace(True)
                                Dim sf As StackFrame = st.GetFrame(0)
                                TraceWrapper.TracePrintCom("myField is nothing.", TraceLevel.Warning, sf.GetMethod.Name)
                            End If
                            FieldText = ""

                        End If
                    End If


                    FixAmpersand(FieldText)

                    myFont = New Font(myField.FontFace, myField.FontSize)
                    ' The margin adjustments shift the box but cancel out in the width and height.
                    ' Example: X1 100, X2 300 and LeftMarginAdjust 10 give x 110 and width 200.
                    myRectf = New RectangleF(myField.X1 + LeftMarginAdjust, myField.Y1 + TopMarginAdjust, _
                         (myField.X2 + LeftMarginAdjust) - (myField.X1 + LeftMarginAdjust), _
                        (myField.Y2 + TopMarginAdjust) - (myField.Y1 + TopMarginAdjust))
                    myFormat.Trimming = StringTrimming.None
                    ' Only the WRAP display format may wrap inside the box. Every field uses
                    ' NoClip, so text can extend past its box instead of being cut off.
                    If myField.DisplayFormat = "WRAP" Then
                        myFormat.FormatFlags = StringFormatFlags.NoClip
                    Else
                        myFormat.FormatFlags = StringFormatFlags.NoClip Or StringFormatFlags.NoWrap
                    End If

                    If FieldText Is Nothing OrElse FieldText.Length = 0 Then
                        If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                            Dim st As New StackTrace(True)
                            Dim sf As StackFrame = st.GetFrame(0)
                            TraceWrapper.TracePrintCom("sFieldText is nothing or is empty.", TraceLevel.Warning, sf.GetMethod.Name)
                        End If
                    End If
                    If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        If FieldText Is Nothing Then
                            FieldText = ""
                        End If
                        TraceWrapper.TracePrintCom("Drawing field: " & FieldText, TraceLevel.Verbose, sf.GetMethod.Name)
                    End If
                    ' System forms go through DrawStringSystemForm so that CRLF-separated lines
                    ' are placed one below another.
                    If Me.Pages.Item(PageIndex).FormID <> FormTypes.SystemForms Then
                        e.DrawString(FieldText, myFont, Brushes.Black, myRectf, myFormat)
                    Else
                        DrawStringSystemForm(e, FieldText, myFont, myRectf, myFormat)
                    End If
                    ' A new font is created for each field from its own face and size, then
                    ' disposed after drawing.
                    myFont.Dispose()
                End If ' Not myField.FixedData

            Next

            ' This 8-point font is never drawn with; it is replaced before the header is drawn.
            myFont = New Font("Courier New", 8)
            myFormat.Alignment = StringAlignment.Center
            ReDim footerLines(1)
            If Not _Pages.Item(PageIndex).PageFooter Is Nothing Then
                footerSplitPos = InStr(_Pages.Item(PageIndex).PageFooter, "::")
                If footerSplitPos > 1 Then
                    footerLines(0) = Left$(_Pages.Item(PageIndex).PageFooter, footerSplitPos - 1)
                    footerLines(1) = Microsoft.VisualBasic.Right$(_Pages.Item(PageIndex).PageFooter, Len(_Pages.Item(PageIndex).PageFooter) - (footerSplitPos + 1))
                Else
                    footerLines(0) = _Pages.Item(PageIndex).PageFooter
                    footerLines(1) = ""
                End If
            End If

            ' Page 2 of a system form is landscape and gets the wider 3260 header box, matching
            ' SetPrintPageSettings. The orientation flag is shared instance state.
            If _Pages.Item(PageIndex).FormID = FormTypes.SystemForms And _Pages.Item(PageIndex).PageNumber = 2 Then
                myIsLandscapeOrientation = True
                pageHeaderWidth = 3260
            Else
                myIsLandscapeOrientation = False
                pageHeaderWidth = 2510
            End If

            ' The header and footer sit at different y positions when images are being saved than
            ' when the page goes to a printer. Landscape uses the same footer position in both
            ' cases.
            If gblnSaveImages = True Then
                headerTop = 80

                If myIsLandscapeOrientation Then
                    footerTop = 2250
                Else
                    footerTop = 3195
                End If
            Else
                headerTop = 5

                If myIsLandscapeOrientation Then
                    footerTop = 2250
                Else
                    footerTop = 3120
                End If
            End If
            myFont.Dispose()
            myFont = New Font("Courier New", 12)
            myRectf = New RectangleF(20, headerTop, pageHeaderWidth, 50)
            e.DrawString(_Pages.Item(PageIndex).PageHeader, myFont, Brushes.Black, myRectf, myFormat)
            myFont.Dispose()
            ' If there is no second footer line, or no footer at all (a Nothing element compares
            ' equal to ""), one 12-point line is drawn. Otherwise both lines are drawn at 6
            ' points.
            If footerLines(1) = "" Then
                myFont = New Font("Courier New", 12)
                myRectf = New RectangleF(20, footerTop, pageHeaderWidth, 50)
                e.DrawString(footerLines(0), myFont, Brushes.Black, myRectf, myFormat)
            Else
                myFont = New Font("Courier New", 6)
                myRectf = New RectangleF(20, footerTop - 6, pageHeaderWidth, 50)
                e.DrawString(footerLines(0), myFont, Brushes.Black, myRectf, myFormat)

                Dim yHeight As Single = myFont.GetHeight(e)
                ' The second line starts three quarters of a line height below the first, so the
                ' two lines overlap slightly and fit in the footer area.
                myRectf = New System.Drawing.RectangleF(20, footerTop - 6 + yHeight * 0.75, pageHeaderWidth, 50)
                e.DrawString(footerLines(1), myFont, System.Drawing.Brushes.Black, myRectf, myFormat)
            End If

            ' The logged name combines FormID and PageIndex, each as two digits, with
            ' PRINT_PAGEINDEX as four digits. Example: 5, 3 and 12 give "0503_0012".
            imageText = "Printed Image: " & m_strImageLocation & "\" & _
                    Format(_Pages.Item(PageIndex).FormID, "00") & Format(PageIndex, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & " " & Now.ToString
            LogThis(imageText)
            myFont.Dispose()
            myFormat.Dispose()
        Catch exPaintPage As Exception
            ' Any exception during painting is logged with the same image name and traced. It is
            ' not rethrown, so the print job continues with the next page.
            imageText = "Failed to print image: " & m_strImageLocation & "\" & _
            Format(_Pages.Item(PageIndex).FormID, "00") & Format(PageIndex, "00") & "_" & Format(PRINT_PAGEINDEX, "0000") & " " & exPaintPage.Message & " " & Now.ToString
            LogThis(imageText)
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Failed to paint page: " & exPaintPage.Message, TraceLevel.Warning, sf.GetMethod.Name)
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Draws text that may span several CRLF-separated lines. A missing font, Graphics object or
    ''' text is traced and nothing is drawn.
    ''' </summary>
    Private Sub DrawStringSystemForm(ByVal e As System.Drawing.Graphics, ByVal sFieldText As String, ByVal myFont As System.Drawing.Font, ByVal myRectf As System.Drawing.RectangleF, ByVal myFormat As StringFormat)
        If myFont Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to print all lines in system form. No font.", TraceLevel.Warning, sf.GetMethod.Name)
            End If
            Exit Sub
        End If


        If e Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to print all lines in system form. No graphics object.", TraceLevel.Warning, sf.GetMethod.Name)
            End If
            Exit Sub
        End If

        '********** Start of draw loop for all lines in system form field. *****************************************
        If sFieldText Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to print all lines in system form. No field text.", TraceLevel.Warning, sf.GetMethod.Name)
            End If
            Exit Sub
        ElseIf sFieldText.Length = 0 Then
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to print all lines in system form. No field text.", TraceLevel.Warning, sf.GetMethod.Name)
            End If
            Exit Sub
        End If

        Dim myRectfSub As RectangleF
        Dim yHeight As Single
        Dim saLines() As String 'Array of text per line for system form.
        ' Each line keeps the X position, width and height of the original box; only its Y
        ' position moves down.
        saLines = Microsoft.VisualBasic.Strings.Split(sFieldText, vbCrLf)
        Dim absoluteYCoor As Integer
        Dim iLinesCount As Integer = saLines.GetLength(0)
        If iLinesCount = 0 Then
            Exit Sub
        Else

            ' Lines are spaced at 95% of the font height. Example: with a height of 20, three
            ' lines start at offsets 0, 19 and 38. Empty lines are not drawn but still take up
            ' their slot.
            yHeight = myFont.GetHeight(e) * 0.95
            For absoluteYCoor = 0 To saLines.GetLength(0) - 1
                myRectfSub = New System.Drawing.RectangleF(myRectf.X, myRectf.Y + absoluteYCoor * yHeight, myRectf.Width, myRectf.Height)
                If Not saLines(absoluteYCoor) Is Nothing Then
                    If saLines(absoluteYCoor).Length > 0 Then
                        e.DrawString(saLines(absoluteYCoor), myFont, System.Drawing.Brushes.Black, myRectfSub, myFormat)
                    End If
                Else
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Unable to print all lines in system form.", TraceLevel.Warning, sf.GetMethod.Name)
                    End If
                End If
            Next 'absoluteYCoor
        End If
        '********** End of draw loop for all lines in system form field. *****************************************

    End Sub

    ''' <summary>
    ''' Runs with QueryPageSettings arguments before each page prints, so it uses PRINT_PAGEINDEX
    ''' for the page about to be painted.
    ''' </summary>
    Private Sub SetPrintPageSettings(ByVal sender As Object, ByVal e As System.Drawing.Printing.QueryPageSettingsEventArgs)
        If myIsUsePageByPagePaperSource Then
            Dim pageBinName As String = _Pages.Item(PRINT_PAGEINDEX).PrinterTray
            ' The page's tray name is matched to the printer's paper sources, ignoring case and
            ' surrounding spaces. The first match wins; with no match the paper source is left
            ' unchanged.
            For Each ps As System.Drawing.Printing.PaperSource In myPD.PrinterSettings.PaperSources
                If UCase(Trim$(pageBinName)) = UCase(Trim$(ps.SourceName)) Then

                    e.PageSettings.PaperSource = ps
                    Exit For
                End If
            Next
        End If

        'Change orientation to landscape if necessary.
        If _Pages.Item(PRINT_PAGEINDEX).FormID = FormTypes.SystemForms Then
            ' Page 2 of a system form prints landscape; every other page is forced to portrait.
            ' This sets the same flag that PaintPage uses to choose the header width.
            If _Pages.Item(PRINT_PAGEINDEX).PageNumber = 2 Then
                myIsLandscapeOrientation = True
                e.PageSettings.Landscape = True
            Else
                e.PageSettings.Landscape = False
                myIsLandscapeOrientation = False
            End If
        Else
            e.PageSettings.Landscape = False
            myIsLandscapeOrientation = False
        End If
    End Sub
#End Region

End Class
