' Builds the fixed-format text records of an ELF electronic filing: a header, a transmitter
' record, a summary trailer, and one attachment record for each entry in Attachments. Every record
' starts with a four-digit length prefix and ends with '#'. Handle_Special_Fields is called once
' per field, in order. It merges groups of numbered fields (yes/no members, select boxes and dates
' split into parts) into one '[nnnn]value' entry held in gstrSpecialFieldValue, and hands the
' finished entry back when the base name changes. ExportATT finds page and field locations through
' GetField, GetFormScheduleAttachedTo and GetAttachmentTypeLetter. ExportATT adds to
' mintCount_UAI, mintCount_UAT and mintRecordCount, which CreateELFSummary writes out, so the
' summary must be built after the attachments are exported. On failure, the record builders show a
' message through RaiseMessage and raise the error again to the caller.
Option Strict Off
Option Explicit On

Imports RLECOMPRESSLib

Partial Public NotInheritable Class EFASTPrint2006

   ''' <summary>
   ''' Base name, with trailing digits removed, of the last special-field group handled. When the
   ''' next call brings a different base name, the pending group is closed.
   ''' </summary>
   Private mstrSpecialFieldName As String
   ''' <summary>
   ''' Set once a yes\no group has taken its first non-empty value, so later members of the same
   ''' group are ignored. It is reset when the group's field ending in 1 arrives.
   ''' </summary>
   Private mblnYes_No_Field As Boolean
   ''' <summary>
   ''' Plays the same role as mblnYes_No_Field for selectone groups and for the three selectmulti
   ''' groups that keep only one value; all of these share this one flag.
   ''' </summary>
   Private mblnSelect_Field As Boolean

   ''' <summary>
   ''' Returns 1 when the field was absorbed into a group, 3 when it closed a group, 2 when it is
   ''' not a special field, and -1 on any error. It returns 0 when a date part other than 0 or 2
   ''' arrives empty. A finished group is passed back in strPreviousFieldData.
   ''' </summary>
   Private Function Handle_Special_Fields(ByVal MyField As Field, ByRef strPreviousFieldData As String) As Integer
      'Issue 111595 - Modified this function to handle special case fields.  Simply kick back
      'the field name and get it out of there.
      On Error GoTo ErrHandler
      Dim strSpecType As String
      Dim lngRetVal As Integer

      ' Works out the base name of the group by dropping one or two trailing characters when they
      ' read as a number. Example: ACTRL-VALUE-DATE2 ends in "E2", which is not numeric, so one
      ' character goes and the base is ACTRL-VALUE-DATE. A name ending in "12" loses both digits,
      ' and since IsNumeric accepts "-1", a name ending in "-1" also loses two characters.
      If IsNumeric(Right(MyField.FieldName, 1)) = True Then
         If IsNumeric(Right(MyField.FieldName, 2)) = True Then
            strSpecType = Mid(MyField.FieldName, 1, Len(MyField.FieldName) - 2)
         Else
            strSpecType = Mid(MyField.FieldName, 1, Len(MyField.FieldName) - 1)
         End If
      Else
         strSpecType = MyField.FieldName
      End If

      'Initialize gstrSpecialFieldValue if necessary
      If Me.mstrSpecialFieldName <> strSpecType Then
         'Issue 121050 - Terminate the field if it has been left open
         If InStr(Me.gstrSpecialFieldValue, "]") = Len(Me.gstrSpecialFieldValue) Then
            ' When the first ']' is at the very end, the buffer holds only a '[nnnn]' tag with no
            ' value, or is empty. The tag is dropped rather than passed on.
            Me.gstrSpecialFieldValue = ""
         End If
         ' On a change of base name, the pending group is handed to the caller and the buffer
         ' starts clean. Ordinary fields never update mstrSpecialFieldName, so this runs for them
         ' too; with nothing pending, the caller receives an empty string. When the base name is
         ' unchanged, strPreviousFieldData keeps whatever the caller passed.
         strPreviousFieldData = Me.gstrSpecialFieldValue
         Me.gstrSpecialFieldValue = ""

      End If

      ' The field type chooses the merge rule. The comparison is lower-cased, and the literal
      ' "yes\no" contains a backslash.
      Select Case LCase(MyField.FieldType)

         Case "yes\no"

            ' A field ending in 1 opens the group: it clears the taken flag and starts the buffer
            ' with the field's own ELF number as a four-digit tag. Example: number 45 gives
            ' "[0045]".
            If Right(MyField.FieldName, 1) = "1" Then
               Me.mblnYes_No_Field = False
               Me.gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
            End If

            'Select the first one of these fields that contains yes or no.
            If MyField.Value <> "" And Me.mblnYes_No_Field = False Then
               ' Only the first non-empty member is kept. A value made only of spaces still sets
               ' the flag but appends nothing, so it blocks the later members.
               Me.mblnYes_No_Field = True
               If Trim(MyField.Value) <> "" Then
                  Me.gstrSpecialFieldValue = Me.gstrSpecialFieldValue & GetFieldValue(MyField)
               End If
            End If

            lngRetVal = 1

            'Issue 121050 - If we're on field 2, we call this processed
            If Right(MyField.FieldName, 1) = "2" Then
               'Terminate the field if it has been left open
               If InStr(Me.gstrSpecialFieldValue, "]") = Len(Me.gstrSpecialFieldValue) Then
                  ' Field 2 closes a yes\no group. Example: if both members were empty, the buffer
                  ' is "[0045]"; its first ']' is at position 6, which equals its length, so the
                  ' buffer is cleared and nothing is emitted.
                  Me.gstrSpecialFieldValue = ""
               End If
               ' A return of 3 tells the caller the group is complete.
               lngRetVal = 3
            End If
            'Issue 111595.  Save strSpec type for use in main logic
            Me.mstrSpecialFieldName = strSpecType

         Case "selectone" 'Issue 112493 - Added this field type to checking

            ' selectone follows the yes\no pattern, except that no member returns 3. The group
            ' ends only when a later call brings a different base name.
            If Right(MyField.FieldName, 1) = "1" Then
               Me.mblnSelect_Field = False
               Me.gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
            End If

            'Select the first one of these fields that contains yes or no.
            If MyField.Value <> "" And Me.mblnSelect_Field = False Then
               Me.mblnSelect_Field = True
               If Trim(MyField.Value) <> "" Then
                  Me.gstrSpecialFieldValue = Me.gstrSpecialFieldValue & GetFieldValue(MyField)
               End If
            End If

            lngRetVal = 1

            'Issue 111595.  Save strSpec type FOR USE IN MAIN LOGIC
            Me.mstrSpecialFieldName = strSpecType

         Case "selectmulti"
            ' These three selectmulti groups keep a single answer. The first non-empty member is
            ' stored; if a later member is also filled, the value after the tag is replaced by a
            ' fixed code ("9" here, "3" for WLFR-REFUND-IND).
            If strSpecType = "TYPE-PLAN-ENTITY-IND" Then
               If Right(MyField.FieldName, 1) = "1" Then
                  Me.mblnSelect_Field = False
                  Me.gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
               End If
               'Select the first one of these fields that contains yes or no.
               If MyField.Value <> "" And Me.mblnSelect_Field = False Then
                  Me.mblnSelect_Field = True
                  If Trim(MyField.Value) <> "" Then
                     Me.gstrSpecialFieldValue = Me.gstrSpecialFieldValue & GetFieldValue(MyField)
                  End If
               ElseIf MyField.Value <> "" And Me.mblnSelect_Field = True Then
                  ' Keeps the text up to and including the first ']' (the tag) and appends the
                  ' fixed code. Example: "[0012]" followed by a first value becomes "[0012]9" once
                  ' a second member is filled; any further filled members give the same result.
                  Me.gstrSpecialFieldValue = Mid(Me.gstrSpecialFieldValue, 1, InStr(1, Me.gstrSpecialFieldValue, "]")) & "9"
               End If
               lngRetVal = 1

               'Issue 111595
               Me.mstrSpecialFieldName = strSpecType
            ElseIf strSpecType = "WLFR-REFUND-IND" Then
               If Right(MyField.FieldName, 1) = "1" Then
                  Me.mblnSelect_Field = False
                  Me.gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
               End If
               'Select the first one of these fields that contains yes or no.
               If MyField.Value <> "" And Me.mblnSelect_Field = False Then
                  Me.mblnSelect_Field = True
                  If Trim(MyField.Value) <> "" Then
                     Me.gstrSpecialFieldValue = Me.gstrSpecialFieldValue & GetFieldValue(MyField)
                  End If
               ElseIf MyField.Value <> "" And Me.mblnSelect_Field = True Then
                  ' Same handling as the group above, but with the fixed code "3".
                  Me.gstrSpecialFieldValue = Mid(Me.gstrSpecialFieldValue, 1, InStr(1, Me.gstrSpecialFieldValue, "]")) & "3"
               End If
               lngRetVal = 1
               'Issue 111595
               Me.mstrSpecialFieldName = strSpecType
            ElseIf strSpecType = "QUAL-SATISFY-COVER-BASIS-IND" Then

               If Right(MyField.FieldName, 1) = "1" Then
                  Me.mblnSelect_Field = False
                  Me.gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
               End If
               'Select the first one of these fields that contains yes or no.
               If MyField.Value <> "" And Me.mblnSelect_Field = False Then
                  Me.mblnSelect_Field = True
                  If Trim(MyField.Value) <> "" Then
                     Me.gstrSpecialFieldValue = Me.gstrSpecialFieldValue & GetFieldValue(MyField)
                  End If
               ElseIf MyField.Value <> "" And Me.mblnSelect_Field = True Then
                  Me.gstrSpecialFieldValue = Mid(Me.gstrSpecialFieldValue, 1, InStr(1, Me.gstrSpecialFieldValue, "]")) & "9"
               End If
               lngRetVal = 1
               'Issue 111595
               Me.mstrSpecialFieldName = strSpecType
            Else
               'We'll be dealing with a select multi where we have multiple values.
               If Right(MyField.FieldName, 1) = "1" Then
                  ' Other selectmulti groups keep every filled member. The field ending in 1
                  ' restarts the buffer with its tag, and each non-empty value is appended in call
                  ' order; no flag is involved.
                  Me.gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]"
               End If

               If MyField.Value <> "" Then
                  Me.gstrSpecialFieldValue = Me.gstrSpecialFieldValue & GetFieldValue(MyField)
               End If

               lngRetVal = 1
               'Issue 111595
               Me.mstrSpecialFieldName = strSpecType

            End If

         Case Else
            ' These are dates split across numbered fields. Parts whose name does not end in 2 are
            ' appended as two-digit numbers. The field ending in 2 closes the group, so it must be
            ' the last part called.
            If strSpecType = "ACTRL-VALUE-DATE" _
            Or strSpecType = "ACTRL-CHG-FNDNG-MTHD-DATE" _
            Or strSpecType = "ACTRL-FNDNG-DEFN-WVR-DATE" _
            Or strSpecType = "PEN-FNDNG-WVRS-DATE" _
            Or strSpecType = "QUAL-TYPE-SUBSTANTIATION-DATE" Then

               If Right(MyField.FieldName, 1) = "2" Then
                  ' The closing part puts its own tag and trimmed value in front of the parts
                  ' already collected. Example: parts 5 and 7, then a closing value 2006 on ELF
                  ' number 30, give "[0030]20060507". If nothing was collected and this value is
                  ' blank, only "[0030]" remains and the check below clears it.
                  Me.gstrSpecialFieldValue = "[" & Format(MyField.FieldELFNumber, "0000") & "]" & Trim(MyField.Value) & Me.gstrSpecialFieldValue
                  If InStr(Me.gstrSpecialFieldValue, "]") = Len(Me.gstrSpecialFieldValue) Then
                     Me.gstrSpecialFieldValue = ""
                  End If
                  lngRetVal = 3
               ElseIf Right(MyField.FieldName, 1) = "0" Then
                  ' A part ending in 0 is added even when blank, so its value must convert to a
                  ' Short; otherwise the error handler returns -1. Example: "7" becomes "07".
                  Me.gstrSpecialFieldValue = Me.gstrSpecialFieldValue & Format(CShort(Trim(MyField.Value)), "00")
                  lngRetVal = 1
               Else
                  ' Other parts are skipped when empty, which leaves the return value at 0.
                  If MyField.Value <> "" Then
                     Me.gstrSpecialFieldValue = Me.gstrSpecialFieldValue & Format(CShort(Trim(MyField.Value)), "00")
                     lngRetVal = 1
                  End If
               End If

               'Issue 111595
               Me.mstrSpecialFieldName = strSpecType
            Else
               ' Not a special field; only the group-change step at the top has run for it.
               lngRetVal = 2
            End If
      End Select

      Handle_Special_Fields = lngRetVal
      Exit Function

ErrHandler:
      ' Any runtime error, such as a failed CShort, lands here. The caller gets -1, and the buffer
      ' keeps whatever was built before the error.
      Handle_Special_Fields = -1
      Exit Function

   End Function
   ''' <summary>
   ''' Maps the attachment type to the one-letter code written in UAT records. Types other than the
   ''' three listed fall through, and the function returns Nothing, which concatenates as an empty
   ''' string.
   ''' </summary>
   Private Function GetAttachmentTypeLetter(ByVal aType As Att_Types) As String

      'This function returns the letter to be used in the attachment record for the type of attachment
      'passed in.

      Select Case aType
         Case Att_Types.AccountantsOpinion
            Return "A"
         Case Att_Types.ActuarialAttachment
            Return "B"
         Case Att_Types.Other
            Return "Z"
      End Select

   End Function
   ''' <summary>
   ''' Gives the three-character form or schedule code used in UAT location records. One-letter
   ''' codes are padded with two spaces so the field is always three wide, and SSA fills it.
   ''' SystemForms shares the Form5500 code, and anything unlisted becomes three spaces.
   ''' </summary>
   Private Function GetFormScheduleAttachedTo(ByVal FormID As FormTypes) As String

      Select Case FormID
         Case FormTypes.Form5500 : Return "5  "
         Case FormTypes.Form5500EZ : Return "Z  "
         Case FormTypes.ScheduleA : Return "A  "
         Case FormTypes.ScheduleB : Return "B  "
         Case FormTypes.ScheduleC : Return "C  "
         Case FormTypes.ScheduleD : Return "D  "
         Case FormTypes.ScheduleE : Return "E  "
         Case FormTypes.ScheduleG : Return "G  "
         Case FormTypes.ScheduleH : Return "H  "
         Case FormTypes.ScheduleI : Return "I  "

         Case FormTypes.ScheduleP
            ' Schedules P and T are still coded, but they produce a warning trace when warning
            ' tracing is on. Frame 0 of a new StackTrace is this method, so its name is what the
            ' trace reports.
            If DoTrace(TraceLevel.Warning) Then
               Dim T As StackTrace = New StackTrace(True)
               Dim oFrame As StackFrame = T.GetFrame(0)
               TracePrintCom("Schedule P, which is no longer supported is included in filing.", TraceLevel.Warning, oFrame.GetMethod.Name)
            End If
            Return "P  "
         Case FormTypes.ScheduleR : Return "R  "

         Case FormTypes.ScheduleSSA : Return "SSA"

         Case FormTypes.ScheduleT
            If DoTrace(TraceLevel.Warning) Then
               Dim T As StackTrace = New StackTrace(True)
               Dim oFrame As StackFrame = T.GetFrame(0)
               TracePrintCom("Schedule T, which is no longer supported is included in filing.", TraceLevel.Warning, oFrame.GetMethod.Name)
            End If
            Return "T  "
         Case FormTypes.SystemForms
            Return "5  "

         Case Else
            Return "   "
      End Select
   End Function
    ''' <summary>
    ''' Builds one record per attachment and returns them all joined in order. Text attachments
    ''' become UAT records that carry the text inline; every other format becomes a UAI record that
    ''' names a separate file. lngStartIndex shifts the file numbering so a later call can continue
    ''' after earlier attachments.
    ''' </summary>
    Private Function ExportATT(Optional ByVal lngStartIndex As Long = 0) As String

        On Error GoTo ExportATT_Error

        Dim strTemp As String
        Dim strLocationRecord As String
        Dim lngRecLen As Integer
        Dim strAttachmentFile As String
        Dim i As Integer
        Dim strFLT As String
        Dim intFLTCounter As Integer

        strLocationRecord = ""

        'Loop through the attachments collection, retrieving and adding each one.
       For i = 0 To Me.Attachments.Count - 1

            ' The attachment format alone decides between an inline UAT record and a UAI file
            ' reference.
            If Me.Attachments(i).Attachment_Format = Att_Format.TEXT_ATTACHMENT Then

                'Since this is an UAT record, increment the count for the number of UAT's generated
                mintCount_UAT = mintCount_UAT + 1

                If Me.Attachments(i).AttachTo = Att_To.Field Then
                    ' The UAT location part is laid out as: tag, 60 spaces, type letter, two
                    ' spaces, schedule occurrence (3), form code (3), page occurrence (4), 'PG'
                    ' plus page number (3), then 'FD' plus field number, closed by ' ]'. Up to the
                    ' field number this prefix is 90 characters.
                    strLocationRecord = strLocationRecord & "****[UAT  "
                    strLocationRecord = strLocationRecord & Space(60)
                    strLocationRecord = strLocationRecord & GetAttachmentTypeLetter(Me.Attachments(i).Attachment_Type)
                    strLocationRecord = strLocationRecord & "  "
                    strLocationRecord = strLocationRecord & Format(Me.Pages(Me.Attachments(i).PageIndex).Schedule_Occurrence, "000")
                    strLocationRecord = strLocationRecord & GetFormScheduleAttachedTo(Me.Pages(Me.Attachments(i).PageIndex).FormID)
                    strLocationRecord = strLocationRecord & Format(Me.Pages(Me.Attachments(i).PageIndex).Page_Occurrence, "0000")
                    strLocationRecord = strLocationRecord & "PG"
                    strLocationRecord = strLocationRecord & Format(Me.Pages(Me.Attachments(i).PageIndex).PageNumber, "000")
                    strLocationRecord = strLocationRecord & "FD"
                    ' The field's ELF number is appended as its plain decimal digits, with no
                    ' padding.
                    strLocationRecord = strLocationRecord & GetField(Me.Attachments(i).Field, Me.Attachments(i).PageIndex)
                    strLocationRecord = strLocationRecord & " "
                    strLocationRecord = strLocationRecord & "]"
                ElseIf Me.Attachments(i).AttachTo = Att_To.Page Then
                    strLocationRecord = strLocationRecord & "****[UAT  "
                    strLocationRecord = strLocationRecord & Space(60)
                    strLocationRecord = strLocationRecord & GetAttachmentTypeLetter(Me.Attachments(i).Attachment_Type)
                    strLocationRecord = strLocationRecord & "  "
                    strLocationRecord = strLocationRecord & Format(Me.Pages(Me.Attachments(i).PageIndex).Schedule_Occurrence, "000")
                    strLocationRecord = strLocationRecord & GetFormScheduleAttachedTo(Me.Pages(Me.Attachments(i).PageIndex).FormID)
                    strLocationRecord = strLocationRecord & Format(Me.Pages(Me.Attachments(i).PageIndex).Page_Occurrence, "0000")
                    strLocationRecord = strLocationRecord & "PG"
                    strLocationRecord = strLocationRecord & Format(Me.Pages(Me.Attachments(i).PageIndex).PageNumber, "000")
                    strLocationRecord = strLocationRecord & "FD"
                    ' Page-level attachments use 0000 in place of a field number.
                    strLocationRecord = strLocationRecord & "0000"
                    strLocationRecord = strLocationRecord & " "
                    strLocationRecord = strLocationRecord & "]"

                ElseIf Me.Attachments(i).AttachTo = Att_To.Schedule Then
                    strLocationRecord = strLocationRecord & "****[UAT  "
                    strLocationRecord = strLocationRecord & Space(60)
                    strLocationRecord = strLocationRecord & GetAttachmentTypeLetter(Me.Attachments(i).Attachment_Type)
                    strLocationRecord = strLocationRecord & "  "
                    strLocationRecord = strLocationRecord & Format(Me.Pages(Me.Attachments(i).PageIndex).Schedule_Occurrence, "000")
                    strLocationRecord = strLocationRecord & GetFormScheduleAttachedTo(Me.Pages(Me.Attachments(i).PageIndex).FormID)
                    ' Schedule-level attachments zero the page occurrence, page number and field
                    ' number. Only the schedule occurrence and form code locate them.
                    strLocationRecord = strLocationRecord & "0000"
                    strLocationRecord = strLocationRecord & "PG"
                    strLocationRecord = strLocationRecord & "000"
                    strLocationRecord = strLocationRecord & "FD"
                    strLocationRecord = strLocationRecord & "0000"
                    strLocationRecord = strLocationRecord & " "
                    strLocationRecord = strLocationRecord & "]"

                ElseIf Me.Attachments(i).AttachTo = Att_To.Filing Then
                    strLocationRecord = strLocationRecord & "****[UAT  "
                    strLocationRecord = strLocationRecord & Space(60)
                    strLocationRecord = strLocationRecord & GetAttachmentTypeLetter(Me.Attachments(i).Attachment_Type)
                    strLocationRecord = strLocationRecord & "  "
                    ' Filing-level attachments zero every location field and leave the form code
                    ' blank.
                    strLocationRecord = strLocationRecord & "000"
                    strLocationRecord = strLocationRecord & "   "
                    strLocationRecord = strLocationRecord & "0000"
                    strLocationRecord = strLocationRecord & "PG"
                    strLocationRecord = strLocationRecord & "000"
                    strLocationRecord = strLocationRecord & "FD"
                    strLocationRecord = strLocationRecord & "0000"
                    strLocationRecord = strLocationRecord & " "
                    strLocationRecord = strLocationRecord & "]"
                End If

                'Get the text for attachment type 1.  Will all come up null for other types.
                strAttachmentFile = Me.Attachments(i).AttText

                'Write out the field text to an FLT record in 80 character lengths.
                intFLTCounter = 1
                ' Cuts the text into 80-character pieces, each preceded by a tag 100, 110, 120 and
                ' so on, computed as (counter - 1) * 10 + 100. The counter stops at 41, so at most
                ' 40 pieces are written (tags 100 to 490, 3,200 characters) and anything after
                ' that is left out. Text of exactly 80 characters skips the loop and is written
                ' whole by the next step.
                Do While Len(strAttachmentFile) > 80 And intFLTCounter <> 41
                    strLocationRecord = strLocationRecord & "[" & CStr((intFLTCounter - 1) * 10 + 100) & "]"
                    strLocationRecord = strLocationRecord & Mid(strAttachmentFile, 1, 80)
                    strAttachmentFile = Mid(strAttachmentFile, 81)
                    intFLTCounter = intFLTCounter + 1
                Loop

                ' The remainder, 80 characters or fewer, gets the next tag. Nothing is added for
                ' empty text or once all 40 pieces are used.
                If Len(strAttachmentFile) > 0 And intFLTCounter <> 41 Then
                    strLocationRecord = strLocationRecord & "[" & CStr((intFLTCounter - 1) * 10 + 100) & "]"
                    strLocationRecord = strLocationRecord & strAttachmentFile
                End If

                strLocationRecord = strLocationRecord & "#"
                ' The length prefix counts its own four digits plus the record including '#'.
                ' Example: a page-level record is 96 characters up to ']'. With 100 characters of
                ' text it adds '[100]', 80 characters, '[110]', 20 characters and '#', giving 207,
                ' so the prefix is '0211'.
                lngRecLen = Len(strLocationRecord) + 4

                strLocationRecord = lngRecLen.ToString.PadLeft(4, CType("0", Char)) & strLocationRecord

            Else

                mintCount_UAI = mintCount_UAI + 1

                ' UAI records have a fixed length: everything is padded to 99 characters and '#'
                ' makes 100, matching the '0100' prefix. strLocationRecord is empty at this point
                ' because it is cleared at the end of every pass.
                strLocationRecord = "0100" & strLocationRecord
                strLocationRecord = strLocationRecord & "****UAI  "

                strLocationRecord = strLocationRecord & "  "


                ' The file suffix is i + 1 + lngStartIndex in hex, left-padded to three digits.
                ' Example: the first attachment with start index 0 gives '001', and the eleventh
                ' gives '00B'. The suffix has room for three hex digits, up to FFF.
                strTemp = Hex(i + 1 + lngStartIndex)  'Added startup index 10/28/2008
                strTemp = (Mid("000", 1, 3 - Len(strTemp))) & strTemp

                'Filename put in job 01/2014 PT 201248
                strFLT = m_FilingName & "." & strTemp

                ' The name is padded to 34 characters, so m_FilingName plus the dot and suffix
                ' must fit within 34.
                strLocationRecord = strLocationRecord & strFLT & Space(34 - Len(strFLT))
                'end 01/2014 PT 201248


                strLocationRecord = strLocationRecord & msAtt_Formats(Me.Attachments(i).Attachment_Format)
                strLocationRecord = strLocationRecord & " "

                strLocationRecord = strLocationRecord & msAtt_Types(Me.Attachments(i).Attachment_Type)


                If Me.Attachments(i).AttachTo = Att_To.Field Then
                    strLocationRecord = strLocationRecord & Format(Me.Pages(Me.Attachments(i).PageIndex).Schedule_Occurrence, "000")
                    ' Choose is one-based, so FormID + 1 picks element FormID of msForms as the
                    ' form code.
                    strLocationRecord = strLocationRecord & Choose(Me.Pages(Me.Attachments(i).PageIndex).FormID + 1, msForms)
                    strLocationRecord = strLocationRecord & Format(Me.Pages(Me.Attachments(i).PageIndex).Page_Occurrence, "0000")
                    strLocationRecord = strLocationRecord & "PG"
                    strLocationRecord = strLocationRecord & Format(Me.Pages(Me.Attachments(i).PageIndex).PageNumber, "000")
                    strLocationRecord = strLocationRecord & "FD"
                    ' Unlike the UAT record, the field number here is left-padded to four digits.
                    strLocationRecord = strLocationRecord & GetField(Me.Attachments(i).Field, Me.Attachments(i).PageIndex).ToString.PadLeft(4, CType("0", Char))
                    ' Padding to 99 makes each UAI record the same width, whatever the location
                    ' fields held.
                    strLocationRecord = strLocationRecord & Space(99 - strLocationRecord.Length)
                    strLocationRecord = strLocationRecord & "#"
                ElseIf Me.Attachments(i).AttachTo = Att_To.Page Then
                    strLocationRecord = strLocationRecord & Format(Me.Pages(Me.Attachments(i).PageIndex).Schedule_Occurrence, "000")
                    strLocationRecord = strLocationRecord & Choose(Me.Pages(Me.Attachments(i).PageIndex).FormID + 1, msForms)
                    strLocationRecord = strLocationRecord & Format(Me.Pages(Me.Attachments(i).PageIndex).Page_Occurrence, "0000")
                    strLocationRecord = strLocationRecord & "PG"
                    strLocationRecord = strLocationRecord & Format(Me.Pages(Me.Attachments(i).PageIndex).PageNumber, "000")
                    strLocationRecord = strLocationRecord & "FD"
                    strLocationRecord = strLocationRecord & "0000"
                    strLocationRecord = strLocationRecord & Space(99 - strLocationRecord.Length)
                    strLocationRecord = strLocationRecord & "#"
                ElseIf Me.Attachments(i).AttachTo = Att_To.Schedule Then
                    strLocationRecord = strLocationRecord & Format(Me.Pages(Me.Attachments(i).PageIndex).Schedule_Occurrence, "000")
                    strLocationRecord = strLocationRecord & Choose(Me.Pages(Me.Attachments(i).PageIndex).FormID + 1, msForms)
                    strLocationRecord = strLocationRecord & "0000"
                    strLocationRecord = strLocationRecord & "PG"
                    strLocationRecord = strLocationRecord & "000"
                    strLocationRecord = strLocationRecord & "FD"
                    strLocationRecord = strLocationRecord & "0000"
                    strLocationRecord = strLocationRecord & Space(99 - strLocationRecord.Length)
                    strLocationRecord = strLocationRecord & "#"
                ElseIf Me.Attachments(i).AttachTo = Att_To.Filing Then
                    strLocationRecord = strLocationRecord & "000"
                    strLocationRecord = strLocationRecord & "   "
                    strLocationRecord = strLocationRecord & "0000"
                    strLocationRecord = strLocationRecord & "PG"
                    strLocationRecord = strLocationRecord & "000"
                    strLocationRecord = strLocationRecord & "FD"
                    strLocationRecord = strLocationRecord & "0000"
                    strLocationRecord = strLocationRecord & Space(99 - strLocationRecord.Length)
                    strLocationRecord = strLocationRecord & "#"
                End If

            End If

            ' Each attachment, UAT or UAI, counts as one record toward mintRecordCount.
            mintRecordCount = mintRecordCount + 1

            ' ExportATT starts as Nothing, which concatenates as an empty string, so the records
            ' simply accumulate in loop order.
            ExportATT = ExportATT & strLocationRecord
            ' Clearing here lets each UAT record start from an empty string and lets the UAI
            ' branch prepend '0100' to nothing.
            strLocationRecord = ""
        Next

        Exit Function

ExportATT_Error:

        ' Any failure, including a failed GetField lookup or a bad page index, shows the message
        ' and raises the same error number and description to the caller. The records built so far
        ' are not returned.
        RaiseMessage(CONST_ERROR_90002)

        Err.Raise(Err.Number, , Err.Description)

    End Function
   ''' <summary>
   ''' Returns the ELF number of the field keyed by strFieldID on the given page, looked up in that
   ''' page's field collection for myEFAST_DS. A lookup failure raises a process-status event marked
   ''' ELFFieldNotOnPage, writes a warning trace when enabled, and rethrows so that ExportATT's
   ''' handler takes over.
   ''' </summary>
   Private Function GetField(ByVal strFieldID As String, ByVal lngPageIndex As Long) As Long

      Try
         Dim lngELFNumber As Long
         lngELFNumber = _Pages(CInt(lngPageIndex)).Fields(myEFAST_DS).ItemByKey(strFieldID).FieldELFNumber

         Return lngELFNumber


      Catch ex As Exception
         RaiseProcessStatusEvent(myPrintJobNumber.ToString, ThePrintJobName, ex.Message, Now.ToString, ePrintJobOutcome.ELFFieldNotOnPage)
         If DoTrace(TraceLevel.Warning) Then
            Dim T As StackTrace = New StackTrace(True)
            Dim oFrame As StackFrame = T.GetFrame(0)
            TracePrintCom("Unable to locate field '" & strFieldID & "' on page: " & ex.Message & ". Print job name: " & ThePrintJobName, TraceLevel.Warning, oFrame.GetMethod.Name)
         End If
         Throw ex
      End Try

   End Function
   Private Function CreateELFHeader() As String
      '-----------------------------------------------------------------
      ' This function creates the ELF header record and raises an error if
      ' one occurs.
      '
      '
      ' arg:  none
      ' rturns: strOutPutString (succeed)
      '-----------------------------------------------------------------

      On Error GoTo ErrHandler

      Dim strOutPutString As String

      strOutPutString = ""

      ' The length prefix is fixed at '0036', so the parts below must keep their widths. m_strSDID
      ' is padded to three characters and must not be longer.
      strOutPutString = strOutPutString & "0036"
      strOutPutString = strOutPutString & "****HDR  "
      strOutPutString = strOutPutString & "V"
      strOutPutString = strOutPutString & m_strSDID & Space(3 - Len(m_strSDID))
      strOutPutString = strOutPutString & "000000"
      strOutPutString = strOutPutString & mstrELFFilingType
      strOutPutString = strOutPutString & CStr(VALID_YEAR)
      strOutPutString = strOutPutString & Space(6)
      strOutPutString = strOutPutString & "#"

      ' The header counts toward mintRecordCount, as each attachment record does.
      mintRecordCount = mintRecordCount + 1
      CreateELFHeader = strOutPutString
      Exit Function
ErrHandler:
      RaiseMessage(CONST_ERROR_90003)
      Err.Raise(Err.Number, , Err.Description)

   End Function
   Private Function CreateELFSummary() As String
      '---------------------------------------------------------------------------------------
      ' Proc :    CreateELFSummary()
      ' Purpose : Creates the ELF trailor (summary) record for the ELF
      ' Args :    none
      ' Returns : Success - strOutPutString builds the ELF trailor (summary) record
      '---------------------------------------------------------------------------------------
      On Error GoTo ErrHandler

      Dim strOutPutString As String

      strOutPutString = ""
      ' The summary has a '0112' length prefix. It reads counters that other methods increment,
      ' such as the UAI and UAT counts from ExportATT, so it must be built after them.
      strOutPutString = strOutPutString & "0112"
      strOutPutString = strOutPutString & "****SUM  "
      ' The form page count and the Schedule A, P and T counts are zero-padded. The B through I, R
      ' and SSA counts are appended as they are, with no Format, so each takes the width of its
      ' own string form.
      strOutPutString = strOutPutString & Format((mint5500_Page_Count + mint5500EZ_Page_Count), "00")

      strOutPutString = strOutPutString & Format(mintCount_SCHA, "000")
      strOutPutString = strOutPutString & mintCount_SCHB
      strOutPutString = strOutPutString & mintCount_SCHC
      strOutPutString = strOutPutString & mintCount_SCHD
      strOutPutString = strOutPutString & mintCount_SCHE
      strOutPutString = strOutPutString & mintCount_SCHF
      strOutPutString = strOutPutString & mintCount_SCHG
      strOutPutString = strOutPutString & mintCount_SCHH
      strOutPutString = strOutPutString & mintCount_SCHI
      strOutPutString = strOutPutString & Format(mintCount_SCHP, "000")
      strOutPutString = strOutPutString & mintCount_SCHR
      strOutPutString = strOutPutString & mintCount_SCHSSA
      strOutPutString = strOutPutString & Format(mintCount_SCHT, "000")

      strOutPutString = strOutPutString & Format(mintSchedule_Page_Count, "0000000")

      strOutPutString = strOutPutString & Format(mintCount_UAI, "0000")
      strOutPutString = strOutPutString & Format(mintCount_UAT, "0000")

      ' The filing count is written plus one, in three digits; for example 4 becomes '005'. At
      ' 1000 or more, '000' is written.
      If mintFilings_Count < 1000 Then
         strOutPutString = strOutPutString & Format(mintFilings_Count + 1, "000")
      Else
         strOutPutString = strOutPutString & "000"
      End If

      strOutPutString = strOutPutString & " "
      strOutPutString = strOutPutString & " "

      ' PINs are padded to 16 characters and signer IDs to 9, so none of them may be longer than
      ' that width.
      strOutPutString = strOutPutString & m_strPin1 & Space(16 - Len(m_strPin1))
      strOutPutString = strOutPutString & m_strSignerID1 & Space(9 - Len(m_strSignerID1))
      strOutPutString = strOutPutString & " "

      strOutPutString = strOutPutString & m_strPin2 & Space(16 - Len(m_strPin2))
      strOutPutString = strOutPutString & m_strSignerID2 & Space(9 - Len(m_strSignerID2))

      strOutPutString = strOutPutString & Space(6)
      strOutPutString = strOutPutString & "#"

      ' The summary is the last record counted toward mintRecordCount in this file.
      mintRecordCount = mintRecordCount + 1
      CreateELFSummary = strOutPutString
      Exit Function

ErrHandler:

      RaiseMessage(CONST_ERROR_90004)
      Err.Raise(Err.Number, , Err.Description)

   End Function
   Private Function Create_Trans_Record() As String

      '---------------------------------------------------------------------------------------
      ' Proc :    Create_Trans_Record()
      ' Purpose : Creates the UTP or REO transmitter record for the current ELF record
      ' Args :    none
      ' Returns : Success - strOutPutString builds the transmitter record
      '---------------------------------------------------------------------------------------
      On Error GoTo ErrHandler

      Dim strOutPutString As String

      strOutPutString = ""

      strOutPutString = strOutPutString & "0064"
      strOutPutString = strOutPutString & "****TRANS"
      ' The record type and transmission type are strings looked up by the index fields
      ' mintRecordTypeIND and mintTransType.
      strOutPutString = strOutPutString & msRecordTypes(mintRecordTypeIND)
      ' EFIN and EIN must be numeric text that fits an Integer; they are written as 6 and 9
      ' zero-padded digits. A non-numeric value raises an error that goes to the handler.
      strOutPutString = strOutPutString & Format(CInt(mstrEFIN), "000000")
      strOutPutString = strOutPutString & Format(CInt(mstrEIN), "000000000")
      strOutPutString = strOutPutString & " "

      strOutPutString = strOutPutString & msTransTypes(mintTransType)

      strOutPutString = strOutPutString & "OCX 2006"
      strOutPutString = strOutPutString & Space(12)
      strOutPutString = strOutPutString & Space(8)
      strOutPutString = strOutPutString & "#"
      ' Unlike the header and summary, this record does not add to mintRecordCount.
      Create_Trans_Record = strOutPutString
      Exit Function

ErrHandler:

      RaiseMessage(CONST_ERROR_90005)
      Err.Raise(Err.Number, , Err.Description)

   End Function

End Class
