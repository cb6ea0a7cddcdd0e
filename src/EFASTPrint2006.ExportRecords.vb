' Builds fixed-layout text records from a page's form fields and writes finished text to disk.
' ExportFILData makes one record for a main-form page and ExportSCHData makes one for a schedule
' page. Both walk the page's fields in order and emit each value behind a four-digit tag such as
' "[0045]". They merge runs of numbered sibling fields into one space-joined value, end the record
' with "#" and prefix it with its own total length. Both read and clear the class-wide
' gstrSpecialFieldValue, which Handle_Special_Fields can fill, and each adds one to
' mintRecordCount per record. WriteToFile creates the target folder if needed, then writes a
' string to the file and reports each outcome through RaiseProcessStatusEvent and LogThis.
Imports System.Data.SqlClient
Imports System.IO

Partial Public NotInheritable Class EFASTPrint2006


    ''' <summary>
    ''' Builds one FIL record for a main-form page from every field in MyPage.Fields(myEFAST_DS), in
    ''' index order. The result is a header, then tagged entries, then "#", all preceded by a
    ''' four-digit length.
    ''' </summary>
    Private Function ExportFILData(ByVal MyPage As Page) As String
        ' Any runtime error in the body jumps to BailExportFILData. That path shows
        ' CONST_ERROR_90000 and then raises the error again to the caller with its original number
        ' and description.
        On Error GoTo BailExportFILData
        Dim lngLength As Long
        Dim strFILData, strSpecialFieldValue, strPreviousFieldName, strContinousFields As String
        Dim bIsContinous As Boolean
        Dim intY, intStatus As Integer
        ' Form5500 pages get "55    " in the header and all other form IDs get "55Z   ". The page
        ' number is padded to three digits, so page 7 gives "PG007 ]".
        strFILData = "****[FIL       "
        If MyPage.FormID = FormTypes.Form5500 Then
            strFILData &= "55    PG" & Format(MyPage.PageNumber, "000") & " ]"
        Else
            strFILData &= "55Z   PG" & Format(MyPage.PageNumber, "000") & " ]"
        End If
        strFILData &= ""

        For intY = 0 To MyPage.Fields(myEFAST_DS).Count - 1
            ' The return code chooses the handling. For 3, the text to emit is in the shared
            ' gstrSpecialFieldValue. For 1 and 2, the code appends strSpecialFieldValue. Codes 3
            ' and 1 skip the general handling below, while 2 and any other code still go through
            ' it.
            intStatus = Handle_Special_Fields(MyPage.Fields(myEFAST_DS).ItemByIndex(intY), strSpecialFieldValue)
            If intStatus = 3 Then
                strFILData &= gstrSpecialFieldValue
                ' The value is cleared right after use so the end-of-page check on
                ' gstrSpecialFieldValue does not append the same text again.
                gstrSpecialFieldValue = ""
            ElseIf intStatus = 1 Then
                If strSpecialFieldValue <> "" Then
                    strFILData &= strSpecialFieldValue
                End If
            ElseIf intStatus = 2 Then
                If strSpecialFieldValue <> "" Then
                    strFILData &= strSpecialFieldValue
                End If

            End If

            'If ELF is Blank, There is nothing to add
            If Not intStatus = 3 And Not intStatus = 1 Then
                ' A name that ends in a digit, with no "IND" in its last five characters and no
                ' "CODE" in its last six, counts as one part of a multi-part value, such as NAME1,
                ' NAME2 or ADDR10, ADDR11. Its value is joined with its siblings into a single
                ' tagged entry.
                If IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, 1)) And InStr(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, 5), "IND") < 1 And (IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, 1)) And InStr(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, 6), "CODE") < 1) Then
                    If IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, 2)) Then
                        ' With two trailing digits the stem is the name minus two characters. It
                        ' is compared with strPreviousFieldName, which is stripped the same way at
                        ' the end of each pass, so "ADDR11" after "ADDR10" matches on "ADDR" and
                        ' is added after a space.
                        If strPreviousFieldName = Left(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, Len(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName) - 2) Then
                            ' Empty parts are skipped, so a blank sibling adds no extra space.
                            If MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value <> "" Then
                                strContinousFields &= " " & MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value
                            End If
                            bIsContinous = True
                        Else
                            ' A new stem starts here. The pending buffer is emitted first, unless
                            ' it ends in "]", which means it holds only its tag and no value; in
                            ' that case it is dropped.
                            If bIsContinous Then
                                If Right(Trim(strContinousFields), 1) = "]" Then
                                    strContinousFields = ""
                                Else
                                    strFILData &= strContinousFields & ""
                                    strContinousFields = ""
                                End If
                            End If
                            ' The buffer starts with the tag of the first part only, and later
                            ' parts add values without their own tags. For example, FieldELFNumber
                            ' 45 with value "MAIN ST" starts "[0045]MAIN ST".
                            strContinousFields = "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value
                            bIsContinous = True
                        End If
                    Else
                        ' This is the same joining for a single trailing digit: "NAME2" matches a
                        ' previous "NAME1" because both reduce to "NAME".
                        If strPreviousFieldName = Left(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, Len(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName) - 1) Then
                            If MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value <> "" Then
                                strContinousFields &= " " & MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value
                            End If
                            bIsContinous = True
                        Else
                            If bIsContinous Then
                                If Right(Trim(strContinousFields), 1) = "]" Then
                                    strContinousFields = ""
                                Else
                                    strFILData &= strContinousFields & ""
                                    strContinousFields = ""

                                End If
                            End If
                            strContinousFields = "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value
                            bIsContinous = True
                        End If

                    End If
                Else
                    ' Any other field ends a run. The pending joined value is emitted, or dropped
                    ' if it is only a tag, before this field's own entry.
                    If bIsContinous Then
                        If Right(Trim(strContinousFields), 1) = "]" Then
                            strContinousFields = ""
                        Else
                            strFILData &= strContinousFields & ""
                            strContinousFields = ""
                        End If
                        bIsContinous = False
                    End If
                    If Trim(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value) <> "" Then
                        ' A name ending in a digit gets here only when IND or CODE sits near its
                        ' end. Values of "1" or "X", and any "-IND" field, are written as
                        ' FieldFormat when it is set, or else as the last character of the name.
                        ' For example, "TYPE-IND3" with no FieldFormat is written as "3".
                        If IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, 1)) Then
                            'If data value of "1" bool true value, then print bool EFIN.
                            If MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value = "1" Or UCase(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value) = "X" Or (InStr(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, "-IND")) > 0 Then
                                If MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldFormat <> "" Then
                                    strFILData = strFILData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldFormat & ""
                                Else
                                    strFILData = strFILData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber, "0000") & "]" & Right(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, 1) & ""
                                End If
                            Else
                                strFILData = strFILData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value & ""
                            End If

                        Else
                            ' For names without a trailing digit, a DisplayFormat of "X" writes
                            ' the fixed value 1 whatever is stored. Any other format writes the
                            ' stored value.
                            Select Case UCase(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).DisplayFormat)
                                Case "X"
                                    strFILData = strFILData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber, "0000") & "]1"
                                Case Else
                                    strFILData = strFILData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value & ""
                            End Select

                        End If

                    End If
                End If
            End If
            ' Up to two trailing digits are stripped so the next field can be compared by stem.
            ' This runs for every field, including those handled by Handle_Special_Fields, so a
            ' special field also ends a stem match.
            strPreviousFieldName = MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName
            If IsNumeric(Right(strPreviousFieldName, 1)) Then
                strPreviousFieldName = Left(strPreviousFieldName, Len(strPreviousFieldName) - 1)
                If IsNumeric(Right(strPreviousFieldName, 1)) Then
                    strPreviousFieldName = Left(strPreviousFieldName, Len(strPreviousFieldName) - 1)
                End If
            End If
        Next

        'If the current field isn't going to continue with additional values, then add it to the bar code if it has a value
        If bIsContinous Then
            ' A joined run still pending at the end of the page is flushed with the same rule: a
            ' buffer that is only a tag is dropped.
            If Right(Trim(strContinousFields), 1) = "]" Then
                strContinousFields = ""
            Else
                strFILData &= strContinousFields & ""

                strContinousFields = ""
            End If
            bIsContinous = False
        ElseIf gstrSpecialFieldValue <> "" Then
            ' This runs only when no joined run is pending. InStr gives the first "]", so the
            ' value is dropped only when that bracket is its last character: "[0123]" is dropped
            ' and "[0123]ABC" is appended.
            If InStr(gstrSpecialFieldValue, "]") = Len(gstrSpecialFieldValue) Then
                gstrSpecialFieldValue = ""
            Else
                strFILData &= gstrSpecialFieldValue & ""
                gstrSpecialFieldValue = ""
            End If
        End If

        strFILData &= "#"
        ' The length counts the whole record, including its four-digit prefix. A 96-character body
        ' plus "#" gives 100, so the record starts "0100".
        lngLength = Len(strFILData) + 4 'Add 4 for the size of the length field itself
        strFILData = Format(lngLength, "0000") & strFILData
        ' The counter belongs to the class and grows once for each FIL or SCH record built.
        mintRecordCount = mintRecordCount + 1
        Return strFILData

BailExportFILData:
        RaiseMessage(CONST_ERROR_90000)
        Err.Raise(Err.Number, , Err.Description)
        Return "ERROR"
    End Function


    ''' <summary>
    ''' Writes strData to strFilename and returns True on success. It returns False when the folder
    ''' cannot be created or the write fails, and each case is reported with the job number and
    ''' ThePrintJobName.
    ''' </summary>
    Private Function WriteToFile(ByVal theJobNumber As Integer, ByVal strData As String, ByVal strFilename As String) As Boolean
        Dim strPath As String
        Dim theFile As StreamWriter
        'Verify or create the folder before writing the file
        strPath = Path.GetDirectoryName(strFilename)
        ' A missing folder is created first. Both its creation and a failure to create it are
        ' raised as status events and logged before anything is written.
        If Not Directory.Exists(strPath) Then
            Try
                Directory.CreateDirectory(strPath)
                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, strFilename, Now.ToString, ePrintJobOutcome.CreatedFolderForDOLFile)
                LogThis("Created folder for file: " & strFilename)
            Catch ex As Exception
                RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, strFilename, Now.ToString, ePrintJobOutcome.FailedToCreatedFolderForDOLFile)
                LogThis("Failed to create  folder for file: " & strFilename & " " & ex.Message)
                Return False
            End Try
        End If

        ' StreamWriter(String) creates the file or overwrites an existing one. The constructor is
        ' outside the Try, so an error while opening the file goes to the caller instead of
        ' returning False.
        theFile = New StreamWriter(strFilename)

        Try
            ' Only a failure to write, flush or close leads to the FailedToWriteToELFFile outcome.
            theFile.Write(strData)
            theFile.Flush()
            theFile.Close()
        Catch ex As Exception
            RaiseProcessStatusEvent(theJobNumber.ToString, ThePrintJobName, strFilename, Now.ToString, ePrintJobOutcome.FailedToWriteToELFFile)
            LogThis("Failed to write to ELF(DOL) file: " & strFilename & " " & ex.Message)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Builds one SCH record for a schedule page, with the same tagging, joining and length prefix
    ''' as ExportFILData. It uses only fields flagged InBarcode and adds rules for Schedule R and
    ''' tag 2295. It has no error handler, so exceptions go straight to the caller.
    ''' </summary>
    Private Function ExportSCHData(ByVal MyPage As Page, ByVal lngSchOccur As Long, _
    ByVal lngPageOccur As Long) As String
        Dim lngLength As Long
        Dim strSCHData, strSpecialFieldValue, strPreviousFieldName, strContinousFields As String
        Dim bIsContinous As Boolean
        Dim intY, intStatus As Integer

        ' The header is three-digit schedule occurrence, schedule code, four-digit page occurrence
        ' and page number. For occurrence 2 of Schedule A, page occurrence 1, page 3, it is
        ' "****[SCH  002A  0001 PG003 ]".
        strSCHData = "****[SCH  "
        strSCHData &= Format(lngSchOccur, "000")

        ' Each listed schedule adds a code padded to three characters so the header keeps a fixed
        ' width. A FormID not listed adds nothing, and the header comes out three characters
        ' shorter.
        Select Case MyPage.FormID

            Case FormTypes.ScheduleA
                strSCHData &= "A  "
            Case FormTypes.ScheduleB
                strSCHData &= "B  "
            Case FormTypes.ScheduleC
                strSCHData &= "C  "
            Case FormTypes.ScheduleD
                strSCHData &= "D  "
            Case FormTypes.ScheduleE
                strSCHData &= "E  "
            Case FormTypes.ScheduleF
                strSCHData &= "F  "
            Case FormTypes.ScheduleH
                strSCHData &= "H  "
            Case FormTypes.ScheduleI
                strSCHData &= "I  "
            Case FormTypes.ScheduleR
                strSCHData &= "R  "
            Case FormTypes.ScheduleG
                strSCHData &= "G  "
            Case FormTypes.ScheduleP
                strSCHData &= "P  "
            Case FormTypes.ScheduleT
                strSCHData &= "T  "

            Case FormTypes.ScheduleSSA
                strSCHData &= "SSA"

        End Select


        strSCHData &= Format(lngPageOccur, "0000")
        strSCHData &= " PG" & Format(MyPage.PageNumber, "000") & " ]"

        Dim sEFIN As String
        Dim sEFINBarcode As String ' for efin 2295
        Dim sEFINDOLFile As String ' for efin 2295
        Dim sEFINForm As String ' for efin 2295

        For intY = 0 To MyPage.Fields(myEFAST_DS).Count - 1
            ' Fields not flagged InBarcode are skipped entirely, including the stem update. A
            ' joined run can therefore continue across them.
            If MyPage.Fields(myEFAST_DS).ItemByIndex(intY).InBarcode = True Then
                intStatus = Handle_Special_Fields(MyPage.Fields(myEFAST_DS).ItemByIndex(intY), strSpecialFieldValue)
                If intStatus = 3 Then
                    strSCHData &= gstrSpecialFieldValue
                    gstrSpecialFieldValue = ""
                ElseIf intStatus = 1 Then
                    If strSpecialFieldValue <> "" Then
                        If MyPage.FormID <> FormTypes.ScheduleR Then
                            strSCHData &= strSpecialFieldValue
                        Else
                            ' For Schedule R, entries tagged [0250] or [0260] are cut to seven
                            ' characters, which is the tag plus the first character of the value.
                            ' Substring(0, 6) needs the value to be at least six characters long.
                            If strSpecialFieldValue.Substring(0, 6) = "[0250]" Or strSpecialFieldValue.Substring(0, 6) = "[0260]" Then
                                If Len(strSpecialFieldValue) > 6 Then
                                    strSpecialFieldValue = Left(strSpecialFieldValue, 7)
                                End If
                                strSCHData &= strSpecialFieldValue
                            Else
                                strSCHData &= strSpecialFieldValue
                            End If
                        End If

                        ' Here strSpecialFieldValue is cleared after use for both status 1 and
                        ' status 2.
                        strSpecialFieldValue = ""
                    End If
                ElseIf intStatus = 2 Then
                    ' Unlike ExportFILData, status 2 appends the value without checking that it is
                    ' non-empty.
                    strSCHData &= strSpecialFieldValue
                    strSpecialFieldValue = ""

                End If

                'If ELF is Blank, There is nothing to add
                If Not intStatus = 3 And Not intStatus = 1 Then
                    If IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, 1)) And InStr(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, 5), "IND") < 1 And (IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, 1)) And InStr(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, 6), "CODE") < 1) Then
                        If IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, 2)) Then
                            ' The stem may match the name with either its last two or its last one
                            ' character removed. The value is added after a space even when it is
                            ' empty.
                            If strPreviousFieldName = Left(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, Len(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName) - 2) Or strPreviousFieldName = Left(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, Len(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName) - 1) Then
                                strContinousFields &= " " & MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value
                                bIsContinous = True
                            Else
                                If bIsContinous Then
                                    If Right(Trim(strContinousFields), 1) = "]" Then
                                        strContinousFields = ""
                                    Else
                                        strSCHData &= strContinousFields & ""

                                        strContinousFields = ""
                                    End If
                                End If
                                strContinousFields = "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value
                                bIsContinous = True
                            End If
                        Else
                            If strPreviousFieldName = Left(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, Len(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName) - 1) Then
                                ' There is no emptiness check here either, so an empty part still
                                ' adds a space to the joined value.
                                strContinousFields &= " " & MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value
                                bIsContinous = True
                            Else
                                If bIsContinous Then
                                    If Right(Trim(strContinousFields), 1) = "]" Then
                                        strContinousFields = ""
                                    Else
                                        strSCHData &= strContinousFields & ""

                                        strContinousFields = ""

                                    End If
                                End If
                                strContinousFields = "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value
                                bIsContinous = True
                            End If

                        End If
                    Else
                        ' As in ExportFILData, a field that is not a numbered part flushes the
                        ' pending run before its own entry is written.
                        If bIsContinous Then
                            If Right(Trim(strContinousFields), 1) = "]" Then
                                strContinousFields = ""
                            Else
                                strSCHData &= strContinousFields & ""

                                strContinousFields = ""
                            End If
                            bIsContinous = False
                        End If
                        If Trim(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value) <> "" Then
                            ' The checkbox rule is the same as in ExportFILData: "1", "X" or a
                            ' "-IND" name writes FieldFormat or the name's last character instead
                            ' of the value.
                            If IsNumeric(Right(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, 1)) Then
                                'If data value of "1" bool true value, then print bool EFIN.
                                If MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value = "1" Or UCase(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value) = "X" Or (InStr(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, "-IND")) > 0 Then
                                    If MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldFormat <> "" Then
                                        strSCHData = strSCHData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldFormat & ""
                                    Else
                                        strSCHData = strSCHData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber, "0000") & "]" & Right(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName, 1) & ""
                                    End If
                                Else
                                    strSCHData = strSCHData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value & ""
                                End If


                            Else
                                Select Case UCase(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).DisplayFormat)
                                    Case "X"
                                        strSCHData = strSCHData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber, "0000") & "]1"
                                    Case Else
                                        ' Tag 2295 is not written as stored. A stored "12" is
                                        ' written as "[2295]10", and a stored one-character value
                                        ' such as "5" is written as "[2295]0".
                                        If MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber <> 2295 Then
                                            strSCHData = strSCHData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber, "0000") & "]" & MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value & ""
                                        Else
                                            ' Format is INN where N form number, N barcode, N dol file
                                            ' We need to put 0 in each field if current scheduleB
                                            sEFIN = MyPage.Fields(myEFAST_DS).ItemByIndex(intY).Value
                                            ' Only the DOL file part is written; the form and
                                            ' barcode parts are not written here.
                                            GetSchedBPageEFIN2295Fields(sEFIN, sEFINForm, sEFINBarcode, sEFINDOLFile)
                                            '  defection 642
                                            strSCHData = strSCHData & "[" & Format(MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldELFNumber, "0000") & "]" & sEFINDOLFile & ""

                                        End If
                                End Select
                            End If
                        End If
                    End If
                End If
                ' The same two-digit stem stripping as in ExportFILData, but it is done only for
                ' fields flagged InBarcode.
                strPreviousFieldName = MyPage.Fields(myEFAST_DS).ItemByIndex(intY).FieldName
                If IsNumeric(Right(strPreviousFieldName, 1)) Then
                    strPreviousFieldName = Left(strPreviousFieldName, Len(strPreviousFieldName) - 1)
                    If IsNumeric(Right(strPreviousFieldName, 1)) Then
                        strPreviousFieldName = Left(strPreviousFieldName, Len(strPreviousFieldName) - 1)
                    End If
                End If
            End If
        Next

        'If the current field isn't going to continue with additional values, then add it to the bar code if it has a value
        If bIsContinous Then
            If Right(Trim(strContinousFields), 1) = "]" Then
                strContinousFields = ""
            Else
                strSCHData &= strContinousFields & ""
                strContinousFields = ""
            End If
            bIsContinous = False
        ElseIf gstrSpecialFieldValue <> "" Then
            ' The end-of-page special value follows the ExportFILData rule: a bare tag is dropped.
            ' Otherwise it is appended with the Schedule R truncation used for status 1.
            If InStr(gstrSpecialFieldValue, "]") = Len(gstrSpecialFieldValue) Then
                gstrSpecialFieldValue = ""
            Else
                If MyPage.FormID <> FormTypes.ScheduleR Then
                    strSCHData &= gstrSpecialFieldValue
                Else
                    If gstrSpecialFieldValue.Substring(0, 6) = "[0250]" Or gstrSpecialFieldValue.Substring(0, 6) = "[0260]" Then
                        If Len(gstrSpecialFieldValue) > 6 Then
                            gstrSpecialFieldValue = Left(gstrSpecialFieldValue, 7)
                        End If
                        strSCHData &= gstrSpecialFieldValue
                    Else
                        strSCHData &= gstrSpecialFieldValue
                    End If
                End If

                gstrSpecialFieldValue = ""
            End If
        End If

        strSCHData &= "#"
        ' The length prefix is computed exactly as in ExportFILData and includes its own four
        ' characters.
        lngLength = Len(strSCHData) + 4 'Add 4 for the size of the length field itself
        strSCHData = Format(lngLength, "0000") & strSCHData
        mintRecordCount = mintRecordCount + 1
        ' Assigning to the function name and then returning it hands back the finished record.
        ExportSCHData = strSCHData
        Return ExportSCHData


    End Function

    ''' <summary>
    ''' Splits a value into three parts returned ByRef. sForm is everything but the last character,
    ''' and sBarcode and sDOLFile are both sForm with "0" added. For example, "A123" gives sForm
    ''' "A12" and "A120" for the other two, and "123456" is first cut to "1234", giving "1230".
    ''' </summary>
    Private Sub GetSchedBPageEFIN2295Fields(ByVal sIn As String, ByRef sForm As String, ByRef sBarcode As String, ByRef sDOLFile As String)
        ' Format is INN where N form number, N barcode, N dol file
        ' We need to put 0 in each field if current scheduleB pagesing
        Dim iLen As Integer
        ' Nothing, empty or one-character input sets all three outputs to "0". This also keeps
        ' Left from receiving a negative length below.
        If sIn Is Nothing OrElse sIn.Length = 0 OrElse sIn.Length = 1 Then
            sIn = "0"
            sForm = "0"
            sBarcode = "0"
            sDOLFile = "0"
        Else
            ' just in case more than 4 characters passed
            If sIn.Length > 4 Then sIn = Left(sIn, 4)
            iLen = sIn.Length
            ' With four characters, iLen - 1 is 3, so sForm keeps the first three characters and
            ' the last one is replaced by "0" in the other two outputs.
            sForm = Strings.Left(sIn, iLen - 1)
            sBarcode = sForm + "0"
            sDOLFile = sBarcode
        End If
    End Sub


End Class
