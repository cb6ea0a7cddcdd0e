' Part of the class that builds a system-information header, appends lines to a log file, reshapes
' raw field text for printing, and checks a vendor key that decides which forms are flagged.
' SysInfo, LogThis and EPFormat stand alone, and EPFormat also sets the alignment on a
' StringFormat the caller passes in by reference. ValidateKey is the entry point for the key: it
' calls ValidateVendorKey, which returns a two-character code and hands back a decimal form list
' through a ByRef argument. ValidateKey then passes that list to UnlockForms, which rewrites the
' shared maryFormLock array. Most methods write trace output through DoTrace and TracePrintCom.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Management
Imports System.Reflection
Imports Microsoft.VisualBasic.Compatibility

Partial Public NotInheritable Class EFASTPrint2006

    ''' <summary>
    ''' Forwards to RaiseProcessStatusEvent with the job number as text, an empty third argument,
    ''' the current time as text and the InEFASTQueue outcome.
    ''' </summary>
    Friend Sub RaisePrintJobInQueueEvent(ByVal theJobNumber As Integer, ByVal thePrintJobName As String)
        With Me
            .RaiseProcessStatusEvent(theJobNumber.ToString, thePrintJobName, "", Now.ToString, ePrintJobOutcome.InEFASTQueue)
        End With
    End Sub



    ''' <summary>
    ''' Builds a four-line, pipe-delimited text block: OS, date, CPU, memory and screen on line one;
    ''' default printer, resolution and paper-source index on line two; the assembly full name on
    ''' line three; and m_strCustomField on line four. Each line has its own Try, so a failure
    ''' writes "Error" in place of the rest of that line and the following lines are still built.
    ''' </summary>
    Private Function SysInfo() As String
        ' Four-line pipe skeleton that is returned only when the outer Try fails, for example when
        ' the PrintDocument cannot be created.
        Const sBlankHdr As String = "|||||" & _
                                    vbCrLf & _
                                    "||" & _
                                    vbCrLf & _
                                    vbCrLf & _
                                    vbCrLf
        Dim totalMemory As ULong
        Dim obj As ManagementObject
        Dim searcher As ManagementObjectSearcher
        Dim sOperatingSystem As String
        Dim sOSServicePack As String
        Dim sSys As String
        Dim osProc As String

        Dim prDoc As PrintDocument
        Dim iSysDefSource As Short
        Dim psrc As PaperSource

        Dim smModules() As Reflection.Module
        Dim smCurrAssem As Reflection.Assembly
        Dim smCurrMod As Reflection.Module


        'Generate system information to go on the form
        Try
            prDoc = New PrintDocument
            Try
                searcher = New ManagementObjectSearcher _
                ("Select Caption, CSDVersion From Win32_OperatingSystem")

                ' If WMI returns several rows, each pass overwrites the variables, so only the
                ' last row's caption and service pack are kept.
                For Each obj In searcher.Get
                    sOperatingSystem = CStr(obj.GetPropertyValue("Caption"))
                    sOSServicePack = CStr(obj.GetPropertyValue("CSDVersion"))
                Next
                sSys = Trim(sOperatingSystem) + " " + Environment.OSVersion.Version.ToString + "|"
                sSys = sSys + sOSServicePack + "|"
                ' Today's date goes into the header as eight digits in month, day, four-digit-year
                ' order.
                sSys = sSys + Format(Now, "MMddyyyy") + "|"

                searcher = New ManagementObjectSearcher _
                ("Select Name From Win32_Processor")

                ' Like the OS loop, only the last processor's name survives when several are
                ' reported.
                For Each obj In searcher.Get
                    osProc = CStr(obj.GetPropertyValue("Name"))
                Next
                sSys = sSys + Trim(osProc) + "|"

                searcher = New ManagementObjectSearcher _
                ("Select Capacity From Win32_PhysicalMemory")

                ' Capacity is summed over every memory module, so the field holds total installed
                ' bytes; with no rows it stays 0.
                For Each obj In searcher.Get
                    totalMemory = totalMemory + DirectCast(obj.GetPropertyValue("Capacity"), ULong)
                Next
                sSys = sSys + totalMemory.ToString + "|"

                sSys = sSys + _
                (System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width).ToString + _
                " x " + _
                  (System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height).ToString + "|"

            Catch eSysOS As Exception
                ' The partial text built before the exception is kept and "Error" is appended
                ' after it.
                sSys = sSys & ("Error")
                If DoTrace(TraceLevel.Error) Then
                    Dim trace As New StackTrace(True)
                    Dim frame As StackFrame = trace.GetFrame(0)
                    TracePrintCom("Unable to get system info: " & eSysOS.Message, _
                     TraceLevel.Error, frame.GetMethod.Name)
                End If
            Finally
                ' Runs on success and failure alike, so the header always has its line break and
                ' later lines stay aligned.
                sSys = sSys & (vbCrLf)
            End Try

            Try
                sSys = sSys + prDoc.PrinterSettings.PrinterName + "|"
                sSys = sSys + _
                (prDoc.DefaultPageSettings.PrinterResolution.X).ToString + _
                " x " + _
                  (prDoc.DefaultPageSettings.PrinterResolution.Y).ToString + _
                " DPI|"

                ' Produces the zero-based position of the default paper source in PaperSources.
                ' For example, with sources Auto, Tray1 and Tray2 and a default of Tray1, the loop
                ' stops at 1. With no sources it stays -1, and with no match it ends at the count
                ' minus one.
                iSysDefSource = -1
                For Each psrc In prDoc.PrinterSettings.PaperSources
                    iSysDefSource = iSysDefSource + 1S
                    If psrc.SourceName = prDoc.DefaultPageSettings.PaperSource.SourceName Then Exit For
                Next
                sSys = sSys & (iSysDefSource.ToString)
            Catch eSysOS As Exception
                sSys = sSys & ("Error")
                If DoTrace(TraceLevel.Error) Then
                    Dim trace As New StackTrace(True)
                    Dim frame As StackFrame = trace.GetFrame(0)
                    TracePrintCom("Unable to get system info (second line): " & eSysOS.Message, _
                     TraceLevel.Error, frame.GetMethod.Name)
                End If
            Finally
                sSys = sSys & (vbCrLf)
            End Try

            Try
                ' Takes the assembly back from its first module and appends its full name (name,
                ' version, culture, key token).
                smModules = Reflection.Assembly.GetExecutingAssembly().GetModules(False)
                smCurrMod = smModules(0)
                smCurrAssem = smCurrMod.Assembly
                sSys = sSys + smCurrAssem.FullName
            Catch eSysOS As Exception
                sSys = sSys & ("Error")
                If DoTrace(TraceLevel.Error) Then
                    Dim trace As New StackTrace(True)
                    Dim frame As StackFrame = trace.GetFrame(0)
                    TracePrintCom("Unable to get system info (third line): " & eSysOS.Message, _
                     TraceLevel.Error, frame.GetMethod.Name)
                End If
            Finally
                sSys = sSys & (vbCrLf)
            End Try

            Try
                ' Line four is whatever m_strCustomField currently holds, with no formatting
                ' applied.
                sSys = sSys & (m_strCustomField)
            Catch eSysOS As Exception
                sSys = sSys & ("Error")
                If DoTrace(TraceLevel.Error) Then
                    Dim trace As New StackTrace(True)
                    Dim frame As StackFrame = trace.GetFrame(0)
                    TracePrintCom("Unable to get system info (fourth line): " & eSysOS.Message, _
                     TraceLevel.Error, frame.GetMethod.Name)
                End If
            Finally
                sSys = sSys & (vbCrLf)
            End Try

            ' Only the searcher and management object assigned last are disposed here.
            If searcher IsNot Nothing Then searcher.Dispose()
            If obj IsNot Nothing Then obj.Dispose()
            prDoc.Dispose()
            psrc = Nothing

            If DoTrace(TraceLevel.Info) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TracePrintCom("Obtained system info", _
                 TraceLevel.Info, frame.GetMethod.Name)
            End If


            Return sSys
        Catch
            If DoTrace(TraceLevel.Info) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TracePrintCom("Using the default header for the system information.", _
                 TraceLevel.Info, frame.GetMethod.Name)
            End If
            ' Reached only when an exception escapes the inner blocks, such as creating the
            ' PrintDocument.
            Return sBlankHdr
        End Try

    End Function


    ''' <summary>
    ''' Appends sData as one line to EFAST.Log under myLoggingPath, creating the folder first if
    ''' needed. Nothing is written while m_EnableLogging is False.
    ''' </summary>
    Private Sub LogThis(ByVal sData As String)

        Dim tFF As Integer

        Try
            If Not (m_EnableLogging) Then
                Return
            End If
            If Not (Directory.Exists(myLoggingPath)) Then
                Directory.CreateDirectory(myLoggingPath)
            End If
            ' FreeFile gives an unused VB file number, and the same number must be used by
            ' FileOpen, PrintLine and FileClose.
            tFF = FreeFile()
            FileOpen(tFF, myLoggingPath & "\EFAST.Log", OpenMode.Append)
            PrintLine(tFF, sData)
            FileClose(tFF)
        Catch exx As Exception
            ' Failures are reported through RaiseMessage and tracing, not rethrown, so a logging
            ' problem does not stop the caller.
            RaiseMessage(Err.Number, Err.Description)
            If DoTrace(TraceLevel.Error) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TracePrintCom("Unable to log data.", _
                 TraceLevel.Error, frame.GetMethod.Name)
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Turns raw field text into display text according to sFieldDisplayFormat, and sets
    ''' myFormat.Alignment for the caller's drawing: Far for dates and amounts, Center for check,
    ''' flag and date-part fields. ZIP, WRAP and unlisted formats leave the alignment as it was.
    ''' iFieldLength is used only in the warning trace.
    ''' </summary>
    Private Function EPFormat(ByVal sFieldText As String, _
                              ByVal sFieldDisplayFormat As String, _
                              ByVal iFieldDisplayLength As Integer, _
                              ByVal iFieldLength As Integer, _
                              ByRef myFormat As StringFormat, _
                              ByVal sFieldFormat As String _
                              ) As String

        Dim i As Short
        ' Keeps the untouched input so the empty-result warning can show what came in.
        Dim sText As String = sFieldText
        On Error GoTo EPFormatErr

        Select Case sFieldDisplayFormat

            Case "MM/DD/YYYY"

                myFormat.Alignment = StringAlignment.Far
                ' Assumes eight characters in year-month-day order and reorders them; for example
                ' "abcdefgh" becomes "ef/gh/abcd". N/A markers pass through unchanged.
                If UCase(sFieldText) <> "N/A" And
                UCase(sFieldText) <> "N\A" Then
                    sFieldText = Mid(sFieldText, 5, 2) & "/" &
                    Right(sFieldText, 2) & "/" &
                    Left(sFieldText, 4)
                End If


            Case "ZIP"

                ' Input of 1 to 9 characters is right-padded with zeros to nine and split 5-4. For
                ' example "12345" becomes "12345-0000" and "123456789" becomes "12345-6789". Empty
                ' or longer input is left alone.
                If Len(sFieldText) > 0 And
                Len(sFieldText) <= 9 Then

                    For i = 1 To (9 - sFieldText.Length())
                        sFieldText = sFieldText & ("0")
                    Next i

                    Dim sReturnValue As String
                    sReturnValue = Left(sFieldText, 5) & "-" & Right(sFieldText, 4)
                    sFieldText = sReturnValue

                End If

            Case "X"

                myFormat.Alignment = StringAlignment.Center

                ' Only "1", "X" or "x" produces a mark; any other value, including empty, prints
                ' blank.
                If (sFieldText = "1") Or
                (sFieldText = "X") Or
                (sFieldText = "x") Then
                    sFieldText = "X"
                Else
                    sFieldText = ""
                End If

            Case "C/P"

                myFormat.Alignment = StringAlignment.Center

                ' Empty input stays empty; any other value except C or P (either case) is blanked.
                If Len(sFieldText) > 0 Then
                    If UCase(sFieldText) <> "C" And
                    UCase(sFieldText) <> "P" Then
                        sFieldText = ""
                    End If
                End If

            Case "Y/N"

                myFormat.Alignment = StringAlignment.Center

                ' "1"/"Y" map to Y and "2"/"N" map to N. The comparison is case-sensitive, so "y"
                ' is blanked.
                If Len(sFieldText) > 0 Then
                    If sFieldText = "1" Or
                    sFieldText = "Y" Then
                        sFieldText = "Y"
                    ElseIf sFieldText = "2" Or
                    sFieldText = "N" Then
                        sFieldText = "N"
                    Else
                        sFieldText = ""
                    End If
                End If


            Case "MM", "DD", "YYYY"

                myFormat.Alignment = StringAlignment.Center

                If Len(sFieldText) > 0 Then
                    ' Pads to at least two digits, for example "5" becomes "05".
                    sFieldText = VB6.Format(sFieldText, "00")
                End If

            Case "##0.0", "#0.00", "#,###,###,##0.00", "#,###,###,##0.00000"


                If Len(sFieldText) > 0 Then

                    myFormat.Alignment = StringAlignment.Far

                    If IsNumeric(sFieldText) Then

                        ' Input is an integer with implied decimals, scaled by the number of
                        ' decimal places. For example "125" becomes "12.5" under ##0.0, and
                        ' "12345" becomes "123.45" under either two-decimal format. Both branches
                        ' use the same pattern, so amounts print without group separators whatever
                        ' their size.
                        Select Case sFieldDisplayFormat
                            Case "##0.0"
                                sFieldText = VB6.Format(Val(sFieldText) / 10, _
                                sFieldDisplayFormat)

                            Case "#0.00", "#,###,###,##0.00"
                                If Val(sFieldText) / 100 < 1000000 Then
                                    sFieldText = VB6.Format(Val(sFieldText) / 100, _
                                    "#####0.00")
                                Else
                                    sFieldText = VB6.Format(Val(sFieldText) / 100, _
                                    "#####0.00")
                                End If

                            ' Five implied decimals, for example "1234567" becomes "12.34567".
                            Case "#,###,###,##0.00000"
                                If Val(sFieldText) / 100000 < 1000000 Then
                                    sFieldText = VB6.Format(Val(sFieldText) / 100000, _
                                    "#####0.00000")
                                Else
                                    sFieldText = VB6.Format(Val(sFieldText) / 100000, _
                                    "#####0.00000")
                                End If
                        End Select

                    End If
                End If

            Case "WRAP"
                ' WRAP text is not formatted

            Case Else
                ' Any other non-empty format is applied to numeric text, and "0" is left as it is.
                ' If the format contains a comma, the value is printed as a plain whole number
                ' instead, for example "1234567" stays "1234567".
                If (sFieldDisplayFormat <> "") Then
                    If IsDBNull(sFieldText) Then
                        sFieldText = ""
                    ElseIf sFieldText = "0" Then
                    'skip
                    ElseIf IsNumeric(sFieldText) Then
                        If InStr(sFieldDisplayFormat, ",") > 0 Then
                            If Val(sFieldText) < 1000000 And Val(sFieldText) > -1000000 Then
                                sFieldText = VB6.Format(sFieldText, "#####0")
                            Else
                                sFieldText = VB6.Format(sFieldText, "#####0")
                            End If
                        Else
                            sFieldText = VB6.Format(sFieldText, sFieldDisplayFormat)
                        End If
                    End If
                ElseIf Not (iFieldDisplayLength = 0) And
                Len(sFieldText) > iFieldDisplayLength Then

                    ' With no display format, text is cut to the display length; for example
                    ' length 5 turns "ABCDEFG" into "ABCDE". A length of 0 means no limit.
                    sFieldText = Left(sFieldText, iFieldDisplayLength)

                End If
        End Select


        ' An empty result is still returned, but it is also traced as a warning so blank fields
        ' can be tracked down.
        EPFormat = sFieldText

        If sFieldText Is Nothing OrElse sFieldText = "" Then
            If DoTrace(TraceLevel.Warning) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TracePrintCom("Empty field text. Display format: '" & sFieldDisplayFormat _
                & "'. Input field text: " & sText _
                & ". Display field length: " & CStr(iFieldDisplayLength) _
                & ". Field Length: " & CStr(iFieldLength), _
                 TraceLevel.Warning, frame.GetMethod.Name)
            End If
        End If

        Exit Function

' An error raised before the result is assigned leaves the function returning Nothing.
EPFormatErr:

        RaiseMessage(Err.Number, Err.Description)
        If DoTrace(TraceLevel.Warning) Then
            Dim trace As New StackTrace(True)
            Dim frame As StackFrame = trace.GetFrame(0)
            TracePrintCom("Error in formatting field text: " & Err.Description, _
             TraceLevel.Warning, frame.GetMethod.Name)
        End If
        Exit Function

    End Function

    ''' <summary>
    ''' Doubles every lone ampersand so it is treated as literal text, while existing pairs are left
    ''' alone. For example "A&amp;B" becomes "A&amp;&amp;B", "A&amp;&amp;B" is unchanged, and
    ''' "A&amp;&amp;&amp;B" becomes "A&amp;&amp;&amp;&amp;B".
    ''' </summary>
    Private Function FixAmpersand(ByVal sFieldText As String) As String

        Dim iPos As Integer
        Dim iStart As Integer

        iStart = 1
        Do
            iPos = InStr(iStart, sFieldText, "&")
            If iPos > 0 Then
                If Mid(sFieldText, iPos + 1, 1) <> "&" Then
                    sFieldText = Left(sFieldText, iPos) & "&" & Mid(sFieldText, iPos + 1)
                End If
                ' Skips past the pair just found or made, so a doubled ampersand is never found
                ' again and the loop ends.
                iStart = iPos + 2
            End If
        Loop Until iPos = 0

        If DoTrace(TraceLevel.Info) Then
            Dim trace As New StackTrace(True)
            Dim frame As StackFrame = trace.GetFrame(0)
            TracePrintCom("Fixing ampersand.", _
             TraceLevel.Info, frame.GetMethod.Name)
        End If
        Return sFieldText
    End Function

    ''' <summary>
    ''' Returns the vendor code from ValidateVendorKey and, as a side effect, resets every form flag
    ''' from the form list that method hands back.
    ''' </summary>
    Private Function ValidateKey(ByVal sKey As String) As String

        Dim sReturnedKey As String
        Dim sFormKeyList As String

        sReturnedKey = ValidateVendorKey(sKey, sFormKeyList)
        ' A failed check leaves the list empty, so Val gives 0 and UnlockForms sets every flag to
        ' False.
        UnlockForms(CInt(Val(sFormKeyList)))

        If DoTrace(TraceLevel.Info) Then
            Dim trace As New StackTrace(True)
            Dim frame As StackFrame = trace.GetFrame(0)
            TracePrintCom("Validating key.", _
             TraceLevel.Info, frame.GetMethod.Name)
        End If
        Return sReturnedKey

    End Function


    ''' <summary>
    ''' The result is a two-character code, with "XX" meaning rejected. A key is only examined if it
    ''' has more than 12 characters, starts with "E" and contains the marker; otherwise the result
    ''' stays "XX" and sFormKey is not assigned.
    ''' </summary>
    Private Function ValidateVendorKey(ByVal sKey As String, ByRef sFormKey As String) As String

        Dim sKeyDateStamp As String
        Dim sKeyVendorFormIDs As String
        Dim dDecValue As Double
        Dim iPos As Integer

        'default to XX which "means" failed validation
        ValidateVendorKey = "XX"

        ' Look for a starting E (more than 12 chars)
        ' Look for 11EFAST22 in key
        If Len(sKey) > 12 Then
            If Left(sKey, 1) = "E" Then

                iPos = InStr(1, sKey, "11EFAST22")
                If iPos > 0 Then

                    ' Remove vendor (11EFAST22), then starting E, then the last character
                    sKey = Left(sKey, iPos - 1)
                    ' Drops the leading E and the final character of the part before the marker.
                    sKey = Right(sKey, Len(sKey) - 1)
                    sKey = Left(sKey, Len(sKey) - 1)

                    ' Separate vendor data from form data
                    sKeyDateStamp = Left(sKey, Len(sKey) - InStr(1, sKey, "Z"))
                    ' Everything after the first Z becomes the form part. The stamp part is the
                    ' leftmost characters, as many as follow that Z.
                    sFormKey = Right(sKey, Len(sKey) - InStr(1, sKey, "Z"))

                    ' Convert hex to dec
                    dDecValue = Val("&H" & sKeyDateStamp & "&")
                    sKeyDateStamp = CStr(dDecValue)

                    ' The stamp's decimal value becomes the returned code, padded to two digits,
                    ' for example 5 gives "05".
                    ValidateVendorKey = Format(CInt(sKeyDateStamp), "0#")

                    ' Convert hex to dec
                    dDecValue = Val("&H" & sFormKey & "&")
                    ' The form part's decimal value must start with the four digits 2006, and the
                    ' digits after them become the form list. For example, hex "4E63" gives 20067,
                    ' which passes the check and yields the list "7".
                    sFormKey = Mid(CStr(dDecValue), 5)

                    ' Do year check last
                    sKeyVendorFormIDs = Left(CStr(dDecValue), 4)
                    If Double.Parse(sKeyVendorFormIDs) <> 2006 Then
                        ValidateVendorKey = "XX"
                        sFormKey = ""
                    End If

                End If
            End If
        End If

        If DoTrace(TraceLevel.Info) Then
            Dim trace As New StackTrace(True)
            Dim frame As StackFrame = trace.GetFrame(0)
            TracePrintCom("Validate vendor key.", _
             TraceLevel.Info, frame.GetMethod.Name)
        End If

    End Function

    ''' <summary>
    ''' Treats iInputFormKey as a bit mask over forms 1 to mciFormCount, and sets maryFormLock(i) to
    ''' True exactly when bit i-1 is set.
    ''' </summary>
    Private Sub UnlockForms(ByVal iInputFormKey As Integer)

        Dim i As Integer
        Dim iCalcKey As Single

        ' Doubling from 0.5 once per form leaves the weight of the highest form. For example, with
        ' 3 forms the weight goes 1, 2, 4.
        iCalcKey = 0.5
        For i = 1 To mciFormCount
            iCalcKey = iCalcKey + iCalcKey
        Next i

        For i = mciFormCount To 1 Step -1

            ' Walking from the highest weight down, each weight that fits is subtracted and its
            ' flag set. For example, with 3 forms and key 5, form 3 is True (5-4=1), form 2 is
            ' False, and form 1 is True.
            If Int(iInputFormKey / iCalcKey) > 0 Then
                maryFormLock(i) = True
                iInputFormKey = CInt((iInputFormKey - iCalcKey))
            Else
                maryFormLock(i) = False
            End If
            ' Halves the weight for the next lower form: 4, then 2, then 1.
            iCalcKey = CInt((iCalcKey - (iCalcKey * 0.5)))
        Next i

        If DoTrace(TraceLevel.Info) Then
            Dim trace As New StackTrace(True)
            Dim frame As StackFrame = trace.GetFrame(0)
            TracePrintCom("Unlock forms.", _
             TraceLevel.Info, frame.GetMethod.Name)
        End If
    End Sub

End Class
