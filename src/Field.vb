' Holds one form field's layout and current value for a print job, and cleans and checks that
' value. A value assigned through the Value setter is uppercased and trimmed, has control, high
' and reserved characters turned into spaces, and has runs of spaces collapsed. IsFieldDataValid
' repeats that cleanup on the stored value, then applies length, numeric and date rules before
' writing the result back. The owning Page, held in Parent, supplies the form ID and page number.
' That page's own Parent print job receives the messages and status events raised when a value is
' rejected or truncated, or when an error occurs. Fields on the system form type, and fields
' marked as fixed data, skip the cleanup.
Option Strict On
Option Explicit On
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
''' <summary>
''' The three constants below supply the identifiers for the class, its interface and its events
''' when the class is exposed to COM.
''' </summary>
<ComClass(Field.ClassId, Field.InterfaceId, Field.EventsId)> _
Public Class Field


    ''' <summary>
    ''' Fixed COM identifiers; changing them gives COM clients a different registered class.
    ''' </summary>
    Public Const ClassId As String = "6837A58A-2006-4ed2-821D-44169186FB66"
    Public Const InterfaceId As String = "E6F5C4E5-2006-45d4-B8D4-BF4FD8F7E3E4"
    Public Const EventsId As String = "D7846418-2006-4377-9625-D5B4CE95DC58"

    'variables and objects local to this class
    Private _Key As String
    ''' <summary>
    ''' Expected to hold a Page; IsSystemForm, and every reporting path in IsFieldDataValid, casts
    ''' it to Page and reads that page's Parent print job.
    ''' </summary>
    Private _Parent As Object
    Private _strFieldName As String
    Private _strValue As String
    ''' <summary>
    ''' Maximum allowed value length; a value of zero or less turns the length check off.
    ''' </summary>
    Private _intFieldLength As Short
    ''' <summary>
    ''' Compared case-insensitively to choose the validation branch: alphanumeric, numeric, date,
    ''' the yes/no kinds, or anything else.
    ''' </summary>
    Private _strFieldType As String
    ''' <summary>
    ''' Read as "signed" for numeric fields and as "yyyymmdd" for date fields, both compared in
    ''' lower case.
    ''' </summary>
    Private _strFieldFormat As String
    ''' <summary>
    ''' When set, the Value setter discards assignments and IsFieldDataValid accepts the field
    ''' without checks.
    ''' </summary>
    Private _blnFixedData As Boolean
    Private _intFieldELFNumber As Short
    Private _X1 As Long
    Private _Y1 As Long
    Private _X2 As Long
    Private _Y2 As Long
    Private _FontFace As String
    ''' <summary>
    ''' Kept as text and converted on each access of the FontSize property.
    ''' </summary>
    Private _FontSize As String
    Private _FieldIndex As Integer
    Private _InBarcode As Boolean
    Private _CanBeBlank As Boolean
    Private _DisplayLength As Short
    Private _DisplayFormat As String

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Returns False when there is no parent, and also when the parent is not a Page: DirectCast
    ''' then throws, and the catch traces the failure instead of passing it on.
    ''' </summary>
    Private Function IsSystemForm() As Boolean
        If _Parent Is Nothing Then
            Return False
        End If
        Try
            Dim aPage As Page = DirectCast(_Parent, Page)
            Return aPage.FormID = FormTypes.SystemForms
        Catch ex As Exception
            If TraceWrapper.DoTrace(Diagnostics.TraceLevel.Error) Then
                Dim stackTrace As New Diagnostics.StackTrace(True)
                Dim stackFrame As Diagnostics.StackFrame = stackTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to determine if is system form.", Diagnostics.TraceLevel.Error, stackFrame.GetMethod.Name)
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False only when a value is rejected. On the success paths the cleaned value is
    ''' stored back in _strValue, and a rejection leaves the stored value unchanged.
    ''' </summary>
    Friend Function IsFieldDataValid() As Boolean
        On Error GoTo ErrorHandler
        Dim I As Integer, lngAsc As Integer, strMessage As String
        Dim z As Integer
        Dim aPage As Page
        Dim action As ValidationAction
        Dim actions() As ValidationAction
        Dim returnValid As Boolean
        Dim adhocMsg As String
        Dim ejPrintOutcome As EFASTPrint2006.ePrintJobOutcome
        ' Works on a copy of the stored value, read through the Value getter.
        Dim strData As String = Value
        strData = UCase(strData)

        ' System-form and fixed-data fields return here before any cleanup, so their stored value
        ' is left exactly as it was set.
        If IsSystemForm() Then
            Return True
        End If


        'if fixed data then module will provide
        If _blnFixedData Then
            Return True
        End If

        'REPLACE INVALID CHARS IN FIELD WITH SPACES
        strData = Trim(strData)
        ' Each replacement swaps one character for one space, so the string keeps the length the
        ' loop bound was taken from. As soon as one bad character turns up, every code 0-31 and
        ' 127-255 in the whole string is replaced at once. Trim ran first, so a trailing tab
        ' becomes a trailing space that stays: "AB" & vbTab ends as "AB ".
        For I = 1 To Len(strData)
            lngAsc = Asc(Mid(strData, I, 1))
            If lngAsc < 32 Or lngAsc > 126 Then
                For z = 0 To 31
                    strData = Replace(strData, Chr(z), " ")
                Next
                For z = 127 To 255
                    strData = Replace(strData, Chr(z), " ")
                Next
            ElseIf (lngAsc = 42) Or (lngAsc = 35) Or (lngAsc = 91) Or (lngAsc = 93) Then
                'REPLACE THE INVALID CHARACTERS ALSO (ASTERISK, POUND SIGN, LEFT & RIGHT BRACKETS)
                strData = Replace(strData, "*", " ")
                strData = Replace(strData, "#", " ")
                strData = Replace(strData, "[", " ")
                strData = Replace(strData, "]", " ")
            End If
        Next

        ' An N/A value skips the length and type rules and is stored as is.
        If UCase(strData) = "N/A" Then
            strData = UCase(strData)
            GoTo AllDone
        End If
        ' For a field whose name contains EIN, the value APPLIED FOR is exempt from the length
        ' limit; the match works for any input case because the data was already uppercased. With
        ' a length of 9, "APPLIED FOR" (11 characters) passes, while any other 11-character value
        ' goes on to the type check.
        If _intFieldLength > 0 AndAlso (Len(strData) > _intFieldLength) AndAlso _
            ((InStr(_strFieldName, "EIN") > 0 And strData <> "APPLIED FOR") Or _
             (InStr(_strFieldName, "EIN") = 0)) Then
            'PER SPEC, REJECT
            Select Case LCase(_strFieldType)
                ' Over-length alphanumeric values are not rejected. The job gets an
                ' AlphanumericFieldTruncated status and the value is cut to the limit: with a
                ' limit of 5, "ABCDEFG" is stored as "ABCDE". This early return skips the
                ' double-space collapse below.
                Case "alphanumeric"
                    Dim aPrintJob As EFASTPrint2006 = CType(_Parent, Page).Parent
                    strMessage = "Length of value, " & CStr(Len(strData)) & _
                                    ", exceeds maximum allowed length of " & _
                                    _intFieldLength.ToString() & " for field " & _strFieldName & _
                                    ". Field truncated to maximum length."
                    aPrintJob.RaiseProcessStatusEvent(CStr(aPrintJob.ThePrintJobNumber), aPrintJob.ThePrintJobName, strMessage, Now.ToString(), EFASTPrint2006.ePrintJobOutcome.AlphanumericFieldTruncated)
                    If TraceWrapper.DoTrace(Diagnostics.TraceLevel.Info) Then
                        Dim stackTrace As New Diagnostics.StackTrace(True)
                        Dim stackFrame As Diagnostics.StackFrame = stackTrace.GetFrame(0)
                        TraceWrapper.TracePrintCom(strMessage, Diagnostics.TraceLevel.Info, stackFrame.GetMethod.Name)
                    End If
                    ' 2007-06-27 Added
                    ' make sure ElmLen is not exceeded
                    strData = Left(strData, CInt(_intFieldLength))
                    _strValue = strData
                    Return True
                ' Every other field type is rejected on over-length: message 10010, a
                ' MaxFieldLengthExceeded status, and a False result.
                Case Else
                    Dim aPrintJob As EFASTPrint2006 = CType(_Parent, Page).Parent
                    strMessage = "Length of value, " & CStr(Len(strData)) & _
                                                    ", exceeds maximum allowed length of " & _
                                                    _intFieldLength.ToString() & " for field " & _strFieldName
                    aPrintJob.RaiseMessage(10010, strMessage)
                    aPrintJob.RaiseProcessStatusEvent(CStr(aPrintJob.ThePrintJobNumber), aPrintJob.ThePrintJobName, strMessage, Now.ToString(), EFASTPrint2006.ePrintJobOutcome.MaxFieldLengthExceeded)
                    If TraceWrapper.DoTrace(Diagnostics.TraceLevel.Error) Then
                        Dim stackTrace As New Diagnostics.StackTrace(True)
                        Dim stackFrame As Diagnostics.StackFrame = stackTrace.GetFrame(0)
                        TraceWrapper.TracePrintCom(strMessage, Diagnostics.TraceLevel.Error, stackFrame.GetMethod.Name)
                    End If
                    Return False
            End Select
        End If

        'DO ACTUAL FIELD VALIDATION
        Select Case LCase(_strFieldType)
            Case "alphanumeric"
                'PER SPEC, ALLOW YOUR ALPHA NUMERICS TO CONTAIN DOUBLE SPACES
                'THIS IS OK TO DO WITH MOST VALIDATION, BUT SPECIAL CASE YOU CAN'T PROCESS DATES WHERE DATE SEPARATOR IS '  ' (DOUBLE SPACE)
                strData = RecursivelyStripDoubleSpaces(strData)
            Case "numeric"
                ' A signed value with a trailing minus sign is rewritten with a leading one, so
                ' "42-" becomes "-42" before IsNumeric sees it. A lone "-" becomes "-" again and
                ' fails the check below.
                If LCase(_strFieldFormat) = "signed" Then
                    If Right(strData, 1) = "-" Then
                        strData = "-" & Left(strData, Len(strData) - 1)
                    End If
                End If
                ' An empty value passes all of the numeric checks.
                If Not IsNumeric(strData) And Not Len(strData) = 0 Then
                    Dim aPrintJob As EFASTPrint2006 = CType(_Parent, Page).Parent
                    strMessage = "Numeric value expected for field " & _strFieldName
                    aPrintJob.RaiseMessage(10001, strMessage)
                    aPrintJob.RaiseProcessStatusEvent(CStr(aPrintJob.ThePrintJobNumber), aPrintJob.ThePrintJobName, strMessage, Now.ToString(), EFASTPrint2006.ePrintJobOutcome.NumericValueExpectedForField)
                    Return False
                End If

                ' IsNumeric can accept a decimal point, comma or dollar sign, so each of these is
                ' refused separately with its own message 10001 text; "12.5" passes IsNumeric but
                ' is rejected here.
                If Len(strData) <> 0 AndAlso IsNumeric(strData) AndAlso InStr(strData, ".") <> 0 Then
                    Dim aPrintJob As EFASTPrint2006 = CType(_Parent, Page).Parent
                    strMessage = "Numeric value expected for field AND decimal point is not allowed in field - " & _strFieldName
                    aPrintJob.RaiseMessage(10001, strMessage)
                    aPrintJob.RaiseProcessStatusEvent(CStr(aPrintJob.ThePrintJobNumber), aPrintJob.ThePrintJobName, strMessage, Now.ToString(), EFASTPrint2006.ePrintJobOutcome.NumericValueExpectedForField)
                    Return False
                End If

                If Len(strData) <> 0 AndAlso IsNumeric(strData) AndAlso InStr(strData, ",") <> 0 Then
                    Dim aPrintJob As EFASTPrint2006 = CType(_Parent, Page).Parent
                    strMessage = "Numeric value expected for field AND comma is not allowed in field - " & _strFieldName
                    aPrintJob.RaiseMessage(10001, strMessage)
                    aPrintJob.RaiseProcessStatusEvent(CStr(aPrintJob.ThePrintJobNumber), aPrintJob.ThePrintJobName, strMessage, Now.ToString(), EFASTPrint2006.ePrintJobOutcome.NumericValueExpectedForField)
                    Return False
                End If

                If Len(strData) <> 0 AndAlso IsNumeric(strData) Then
                    If InStr(strData, "$") <> 0 Then
                        Dim aPrintJob As EFASTPrint2006 = CType(_Parent, Page).Parent
                        strMessage = "Numeric value expected for field AND dollar sign is not allowed in field - " & _strFieldName
                        aPrintJob.RaiseMessage(10001, strMessage)
                        aPrintJob.RaiseProcessStatusEvent(CStr(aPrintJob.ThePrintJobNumber), aPrintJob.ThePrintJobName, strMessage, Now.ToString(), EFASTPrint2006.ePrintJobOutcome.NumericValueExpectedForField)
                        Return False
                    End If
                End If
            Case "date"
                'PYB PYE date is not validated during PDF field process
                If LCase(_strFieldFormat) = LCase("YYYYMMDD") Then
                    aPage = DirectCast(_Parent, Page)
                    actions = DataValidation.GetValidationActions(CType(aPage.FormID, Pages.FormTypes), aPage.PageNumber)
                    If Not actions Is Nothing AndAlso actions.GetLength(0) > 0 Then
                        For Each action In actions
                            ' The action fills adhocMsg, returnValid and ejPrintOutcome through
                            ' its arguments. When returnValid comes back True, the action's level
                            ' decides what happens: AnError rejects the field with the action's
                            ' own message and outcome, and Warning takes no action.
                            action.ValidateDataField(strData, adhocMsg, returnValid, ejPrintOutcome)
                            If returnValid Then
                                'apply validation rule level
                                Select Case action.TheActionLevel
                                    Case ValidationAction.ActionLevel.AnError
                                        Dim aPrintJob As EFASTPrint2006 = CType(_Parent, Page).Parent
                                        aPrintJob.RaiseProcessStatusEvent(CStr(aPrintJob.ThePrintJobNumber), aPrintJob.ThePrintJobName, adhocMsg, Now.ToString(), ejPrintOutcome)
                                        If TraceWrapper.DoTrace(Diagnostics.TraceLevel.Error) Then
                                            Dim stackTrace As New Diagnostics.StackTrace(True)
                                            Dim stackFrame As Diagnostics.StackFrame = stackTrace.GetFrame(0)
                                            TraceWrapper.TracePrintCom(adhocMsg, Diagnostics.TraceLevel.Error, stackFrame.GetMethod.Name)
                                        End If
                                        Return False
                                    Case ValidationAction.ActionLevel.Warning
                                End Select
                            End If
                        Next
                    End If
                End If

                Select Case LCase(_strFieldFormat)
                    Case "YYYYMMDD", "MM", "DD", "YYYYMMDD"
                        'no date validation
                End Select
            ' These choice types keep their spacing as cleaned above.
            Case "yes/no", "yes/no/na", "multichoice"
                'no validation
            Case Else
                'PER SPEC, ALLOW UNKNOWN ALPHA TYPES TO HAVE DOUBLE SPACES
                strData = RecursivelyStripDoubleSpaces(strData)
        End Select

' Common exit for accepted values: the cleaned text replaces the stored value.
AllDone:
        _strValue = strData
        Return True
' Unexpected errors are traced, passed to the print job as a message and as an
' UnknownFieldValidationError status, and then still counted as valid. The stored value is not
' updated.
ErrorHandler:
        If TraceWrapper.DoTrace(Diagnostics.TraceLevel.Error) Then
            Dim stackTrace As New Diagnostics.StackTrace(True)
            Dim stackFrame As Diagnostics.StackFrame = stackTrace.GetFrame(0)
            TraceWrapper.TracePrintCom("Unknow field validation error.", Diagnostics.TraceLevel.Error, stackFrame.GetMethod.Name)
        End If
        CType(_Parent, Page).Parent.RaiseMessage(Err.Number, Err.Description)
        Dim errorPrintJob As EFASTPrint2006 = CType(_Parent, Page).Parent
        errorPrintJob.RaiseProcessStatusEvent(CStr(errorPrintJob.ThePrintJobNumber), errorPrintJob.ThePrintJobName, Err.Description, Now.ToString(), EFASTPrint2006.ePrintJobOutcome.UnknownFieldValidationError)
        Return True
    End Function

    ''' <summary>
    ''' The getter returns the stored text exactly as the setter or IsFieldDataValid last left it.
    ''' </summary>
    Public Property Value() As String
        Get
            Value = _strValue
        End Get
        Set(ByVal Value As String)
            On Error GoTo ErrorHandler

            ' System-form values are stored raw, without uppercasing or cleanup.
            If IsSystemForm() Then
                _strValue = Value
                Return
            End If

            Dim I As Integer, lngAsc As Integer, strMessage As String
            Dim z As Integer
            Dim aPage As Page
            'REPLACE INVALID CHARS IN FIELD WITH SPACES
            Value = UCase(Value)

            'if fixed data then module will provide
            If _blnFixedData Then
                ' Fixed-data fields ignore assignment completely, so _strValue keeps whatever the
                ' constructor gave it.
                Exit Property
            End If

            Value = Trim(Value)
            For I = 1 To Len(Value)
                lngAsc = Asc(Mid(Value, I, 1))
                If lngAsc < 32 Or lngAsc > 126 Then
                    For z = 0 To 31
                        Value = Replace(Value, Chr(z), " ")
                    Next
                    For z = 127 To 255
                        Value = Replace(Value, Chr(z), " ")
                    Next
                ElseIf (lngAsc = 42) Or (lngAsc = 35) Or (lngAsc = 91) Or (lngAsc = 93) Then
                    'REPLACE THE INVALID CHARACTERS ALSO (ASTERISK, POUND SIGN, LEFT & RIGHT BRACKETS)
                    Value = Replace(Value, "*", " ")
                    Value = Replace(Value, "#", " ")
                    Value = Replace(Value, "[", " ")
                    Value = Replace(Value, "]", " ")
                End If
            Next
            ' The setter does not cut or reject long values. Length limits, numeric checks and
            ' date actions are applied only by IsFieldDataValid.
            If UCase(Value) = "N/A" Then
                Value = UCase(Value)
                GoTo AllDone
            End If
            If _intFieldLength > 0 AndAlso (Len(Value) > _intFieldLength) AndAlso _
                ((InStr(_strFieldName, "EIN") > 0 And Value <> "APPLIED FOR") Or _
                 (InStr(_strFieldName, "EIN") = 0)) Then
                'PER SPEC, REJECT
            End If

            'DO ACTUAL FIELD VALIDATION
            Select Case LCase(_strFieldType)
                Case "alphanumeric"
                    'PER SPEC, ALLOW YOUR ALPHA NUMERICS TO CONTAIN DOUBLE SPACES
                    'THIS IS OK TO DO WITH MOST VALIDATION, BUT SPECIAL CASE YOU CAN'T PROCESS DATES WHERE DATE SEPARATOR IS '  ' (DOUBLE SPACE)
                    Value = RecursivelyStripDoubleSpaces(Value)
                ' Only the trailing-minus rewrite is done here; "42-" is stored as "-42".
                Case "numeric"
                    If LCase(_strFieldFormat) = "signed" Then
                        If Right(Value, 1) = "-" Then
                            Value = "-" & Left(Value, Len(Value) - 1)
                        End If
                    End If
                Case "date"
                    If LCase(_strFieldFormat) = LCase("YYYYMMDD") Then
                    End If

                    Select Case LCase(_strFieldFormat)
                        Case "YYYYMMDD", "MM", "DD", "YYYYMMDD"
                            'no date validation
                    End Select
                Case "yes/no", "yes/no/na", "multichoice"
                    'no validation
                Case Else
                    'PER SPEC, ALLOW UNKNOWN ALPHA TYPES TO HAVE DOUBLE SPACES
                    Value = RecursivelyStripDoubleSpaces(Value)
            End Select

AllDone:
            _strValue = Value
            Exit Property
' On error the value is not stored, and the message goes to the parent page's print job.
ErrorHandler:
            If TraceWrapper.DoTrace(Diagnostics.TraceLevel.Warning) Then
                Dim stackTrace As New Diagnostics.StackTrace(True)
                Dim stackFrame As Diagnostics.StackFrame = stackTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("Unknown field validation error.", Diagnostics.TraceLevel.Warning, stackFrame.GetMethod.Name)
            End If
            CType(_Parent, Page).Parent.RaiseMessage(Err.Number, Err.Description)
        End Set
    End Property

    ''' <summary>
    ''' Repeats the replacement until a pass leaves the length unchanged. Four spaces between A and
    ''' B shrink from length 6 to 4, then to 3, and the third pass changes nothing, so "A B" is
    ''' returned. Null or empty input returns an empty string.
    ''' </summary>
    Friend Function RecursivelyStripDoubleSpaces(ByVal value As String) As String
        'if the value is "" then return ""
        If value Is Nothing OrElse value = "" Then
            Return ""
        End If
        'do a scan until you can verify that no more double spaces can are left
        Dim firstLength As Integer
        Dim secondLength As Integer
        Dim isSecondPass As Boolean = True
        Dim myString As String = value
        firstLength = -1
        secondLength = -1
        While isSecondPass
            firstLength = myString.Length
            ' One Replace pass turns a run of 2n spaces into n spaces, which is why the loop is
            ' needed.
            myString = myString.Replace("  ", " ") 'replace all instances of '  ' with ' '
            secondLength = myString.Length
            If firstLength = secondLength Then
                isSecondPass = False
            End If
        End While
        Return myString
    End Function

    Public ReadOnly Property FieldName() As String
        Get
            FieldName = _strFieldName
        End Get
    End Property

    Public ReadOnly Property FieldLength() As Short
        Get
            FieldLength = _intFieldLength
        End Get
    End Property

    Public ReadOnly Property FieldType() As String
        Get
            FieldType = _strFieldType
        End Get
    End Property

    Public ReadOnly Property FieldFormat() As String
        Get
            FieldFormat = _strFieldFormat
        End Get
    End Property

    ''' <summary>
    ''' Stored and returned as given; nothing else in this class reads it.
    ''' </summary>
    Friend Property FieldELFNumber() As Short
        Get
            FieldELFNumber = _intFieldELFNumber
        End Get
        Set(ByVal Value As Short)
            _intFieldELFNumber = Value
        End Set
    End Property

    ''' <summary>
    ''' Equal to the field name given to the full constructor; after the parameterless constructor
    ''' it stays Nothing.
    ''' </summary>
    Friend Function Key() As String
        Key = _Key
    End Function

    ''' <summary>
    ''' Must be a Page before IsFieldDataValid reports anything, since its messages go through that
    ''' page's Parent print job.
    ''' </summary>
    Friend Property Parent() As Object
        Get
            Parent = _Parent
        End Get
        Set(ByVal Value As Object)
            _Parent = Value
        End Set
    End Property

    Friend Property X1() As Long
        Get
            X1 = _X1
        End Get
        Set(ByVal Value As Long)
            _X1 = Value
        End Set
    End Property

    Friend Property Y1() As Long
        Get
            Y1 = _Y1
        End Get
        Set(ByVal Value As Long)
            _Y1 = Value
        End Set
    End Property

    Friend Property X2() As Long
        Get
            X2 = _X2
        End Get
        Set(ByVal Value As Long)
            _X2 = Value
        End Set
    End Property

    Friend Property Y2() As Long
        Get
            Y2 = _Y2
        End Get
        Set(ByVal Value As Long)
            _Y2 = Value
        End Set
    End Property

    Friend Property FontFace() As String
        Get
            FontFace = _FontFace
        End Get
        Set(ByVal Value As String)
            _FontFace = Value
        End Set
    End Property

    ''' <summary>
    ''' Converted to text on set and back to an integer on get.
    ''' </summary>
    Friend Property FontSize() As Integer
        Get
            FontSize = CInt(_FontSize)
        End Get
        Set(ByVal Value As Integer)
            _FontSize = CStr(Value)
        End Set
    End Property

    Friend Property FieldIndex() As Integer
        Get
            FieldIndex = _FieldIndex
        End Get
        Set(ByVal Value As Integer)
            _FieldIndex = Value
        End Set
    End Property

    Friend Property InBarcode() As Boolean
        Get
            InBarcode = _InBarcode
        End Get
        Set(ByVal Value As Boolean)
            _InBarcode = Value
        End Set
    End Property

    Friend Property CanBeBlank() As Boolean
        Get
            CanBeBlank = _CanBeBlank
        End Get
        Set(ByVal Value As Boolean)
            _CanBeBlank = Value
        End Set
    End Property

    Friend Property DisplayLength() As Short
        Get
            DisplayLength = _DisplayLength
        End Get
        Set(ByVal Value As Short)
            _DisplayLength = Value
        End Set
    End Property

    Friend Property DisplayFormat() As String
        Get
            DisplayFormat = _DisplayFormat
        End Get
        Set(ByVal Value As String)
            _DisplayFormat = Value
        End Set
    End Property

    Friend Property FixedData() As Boolean
        Get
            FixedData = _blnFixedData
        End Get
        Set(ByVal Value As Boolean)
            _blnFixedData = Value
        End Set
    End Property
    ''' <summary>
    ''' Copies every setting into its field. The value is stored without the setter's cleanup, so it
    ''' stays raw until IsFieldDataValid runs. Parent is not assigned here and must be set before
    ''' validation can report a problem.
    ''' </summary>
    Public Sub New(ByVal FieldName As String, ByVal FieldLength As Short, ByVal FieldType As String, ByVal FieldFormat As String, ByVal FixedData As Boolean, ByVal ELFNumber As Short, ByVal X1 As Long, ByVal Y1 As Long, ByVal X2 As Long, ByVal Y2 As Long, ByVal FontFace As String, ByVal FontSize As Integer, ByVal FieldIdx As Integer, ByVal InBarcode As Boolean, ByVal DisplayLength As Short, ByVal DisplayFormat As String, ByVal Value As String)
        _strFieldName = FieldName
        _strValue = Value
        _intFieldLength = FieldLength
        _strFieldType = FieldType
        _strFieldFormat = FieldFormat
        _blnFixedData = FixedData
        _intFieldELFNumber = ELFNumber
        _X1 = X1
        _Y1 = Y1
        _X2 = X2
        _Y2 = Y2
        _FontFace = FontFace
        _FontSize = CStr(FontSize)
        _FieldIndex = FieldIdx
        _InBarcode = InBarcode
        _DisplayLength = DisplayLength
        _DisplayFormat = DisplayFormat
        ' The key is the field name, so two fields with the same name get the same key.
        _Key = FieldName
    End Sub
End Class
