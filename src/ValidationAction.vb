''' <summary>
''' Holds one parsed validation rule: a name, a description and a level, each mapped from text to an
''' enum, plus the data row it came from. The constructor maps the text through the shared string
''' arrays, while TheDateFormat and TheFieldSeq read further columns of the row on demand.
''' ValidateDataField dispatches on the name; only PYB_PYE runs a real check, reporting through its
''' ByRef message, failure flag and outcome arguments.
''' </summary>
Friend Class ValidationAction

    Private myName As ActionName
    Private myActionLevel As ActionLevel
    Private myActionDescription As ActionDescription
    ''' <summary>
    ''' Source row read by TheDateFormat and TheFieldSeq; if it is Nothing, both fall back to their
    ''' defaults through their Catch blocks.
    ''' </summary>
    Private myDataRow As System.Data.DataRow

    Private Const InvalidEFXParamCount As String = "Invalid number of parameters on EFX Line"
    ''' <summary>
    ''' Set from the validationActionDescriptions text by position: "0##" gives e0PP, "0#-#######"
    ''' gives e0P_PPPPPP, and anything else gives X.
    ''' </summary>
    Public Enum ActionDescription
        X
        e0PP
        e0P_PPPPPP
    End Enum
    Public Enum ActionLevel
        Unknown
        Caution
        Warning
        AnError
    End Enum
    Public Enum ActionName
        Unknown
        PYB_PYE
        DisplayFormat
    End Enum
    Public Enum DateFormat
        Unknown
        YYYYMMDD
        MM
        DD
        YYYY
    End Enum
    ''' <summary>
    ''' The Select Case blocks compare against these arrays by index, so reordering an array changes
    ''' which enum value each string yields; the text "Error" maps to ActionLevel.AnError.
    ''' </summary>
    Private Shared dateFormats() As String = New String() {"YYYYMMDD", "MM", "DD", "YYYY"}
    Private Shared validationActionLevels() As String = New String() {"Unknown", "Caution", "Warning", "Error"}
    Private Shared validationActionNames() As String = New String() {"Unknown", "PYB_PYE", "DisplayFormat"}
    Private Shared validationActionDescriptions() As String = New String() {"X", "0##", "0#-#######"}

    Public ReadOnly Property TheName() As ActionName
        Get
            Return myName
        End Get
    End Property

    Public ReadOnly Property TheActionLevel() As ActionLevel
        Get
            Return myActionLevel
        End Get
    End Property
    Public ReadOnly Property TheDescription() As ActionDescription
        Get
            Return myActionDescription
        End Get
    End Property

    Public ReadOnly Property TheDataRow() As System.Data.DataRow
        Get
            Return myDataRow
        End Get
    End Property


    Public ReadOnly Property ThePYB_PYEFormat() As String
        Get
        End Get
    End Property

    ''' <summary>
    ''' Reads the row's Format column on each call; a missing row, missing column, null value or
    ''' unlisted text yields Unknown.
    ''' </summary>
    Public ReadOnly Property TheDateFormat() As DateFormat
        Get
            Dim aDateFormatString As String
            Try
                aDateFormatString = CStr(myDataRow("Format"))
                Select Case aDateFormatString
                    Case dateFormats(0)
                        Return DateFormat.YYYYMMDD
                    Case dateFormats(1)
                        Return DateFormat.MM
                    Case dateFormats(2)
                        Return DateFormat.DD
                    Case dateFormats(3)
                        Return DateFormat.YYYY
                    Case Else
                        Return DateFormat.Unknown
                End Select
            Catch ex As System.Exception
                Return DateFormat.Unknown
            End Try

        End Get

    End Property
    ''' <summary>
    ''' Gives -1 when the row or its FieldSeq value is missing or cannot be converted to Integer.
    ''' </summary>
    Public ReadOnly Property TheFieldSeq() As Integer
        Get
            Try
                Return CInt(myDataRow("FieldSeq"))
            Catch ex As System.Exception
                Return -1
            End Try
        End Get
    End Property

    ''' <summary>
    ''' The row is stored before the text is parsed; name and description are parsed together
    ''' because the description only matters for DisplayFormat.
    ''' </summary>
    Public Sub New(ByVal aName As String, ByVal aDescription As String, ByVal aLevel As String, ByVal aDataRow As System.Data.DataRow)
        myDataRow = aDataRow
        Me.SetTheValidationActionNameDescription(aName, aDescription)
        Me.SetTheActionLevel(aLevel)
    End Sub

    Private Sub SetTheValidationActionNameDescription(ByVal aName As String, ByVal aDescription As String)
        ' An empty name returns at once, leaving the description at its default value X.
        If aName Is Nothing OrElse aName.Length = 0 Then
            myName = ActionName.Unknown
            Return
        End If
        If aDescription Is Nothing Then
            aDescription = ""
        End If
        Select Case aName
            Case validationActionNames(0)
                myName = ActionName.Unknown
                myActionDescription = ActionDescription.X
            Case validationActionNames(1)
                myName = ActionName.PYB_PYE
                myActionDescription = ActionDescription.X
            Case validationActionNames(2)
                myName = ActionName.DisplayFormat
                ' For example, "DisplayFormat" with "0#-#######" gives e0P_PPPPPP, while
                ' "DisplayFormat" with "X" or any other text gives X.
                Select Case aDescription
                    Case validationActionDescriptions(1)
                        myActionDescription = ActionDescription.e0PP
                    Case validationActionDescriptions(2)
                        myActionDescription = ActionDescription.e0P_PPPPPP
                    Case Else
                        myActionDescription = ActionDescription.X
                End Select
            Case Else
                myName = ActionName.Unknown
                myActionDescription = ActionDescription.X
        End Select
    End Sub

    Private Sub SetTheActionLevel(ByVal aLevel As String)
        ' A null or empty level is set to Unknown here, then matches no listed text in the Select
        ' Case below and stays Unknown.
        If aLevel Is Nothing OrElse aLevel.Length = 0 Then
            myActionLevel = ActionLevel.Unknown
        End If
        Select Case aLevel
            Case validationActionLevels(3)
                myActionLevel = ActionLevel.AnError
            Case validationActionLevels(2)
                myActionLevel = ActionLevel.Warning
            Case validationActionLevels(1)
                myActionLevel = ActionLevel.Caution
            Case validationActionLevels(0)
                myActionLevel = ActionLevel.Unknown
            Case Else
                myActionLevel = ActionLevel.Unknown
        End Select
    End Sub

    ''' <summary>
    ''' The failure flag starts True and each branch clears it unless a check fails, so Unknown and
    ''' DisplayFormat names always pass; a null message or date is turned into an empty string
    ''' first.
    ''' </summary>
    Public Function ValidateDataField(ByVal sPYB_PYE As String, ByRef sMessage As String, ByRef didValidationFail As Boolean, ByRef e As EFASTPrint2006.ePrintJobOutcome) As ValidationAction
        didValidationFail = True
        If sMessage Is Nothing Then sMessage = ""
        Select Case myName
            Case ActionName.Unknown
                didValidationFail = False
                Return Me
            Case ActionName.PYB_PYE
                If sPYB_PYE Is Nothing Then sPYB_PYE = ""
                If Not Me.ValidatePYB_PYE(sPYB_PYE, sMessage, didValidationFail, e) Then
                    Return Nothing
                Else
                    Return Me
                End If
            Case Else
                didValidationFail = False
                Return Me
        End Select
    End Function
    Private Function ValidatePYB_PYE(ByVal sPYB_PYE As String, ByRef sMessage As String, ByRef didValidationFail As Boolean, ByRef e As EFASTPrint2006.ePrintJobOutcome) As Boolean
        Dim aFormat As DateFormat
        aFormat = TheDateFormat
        aFormat = DateFormat.YYYYMMDD
        If sPYB_PYE IsNot Nothing Then sPYB_PYE = Trim(sPYB_PYE)
        ' After trimming, a blank value passes, so an absent date is accepted.
        If sPYB_PYE.Length = 0 Then
            didValidationFail = False
            Return True
        End If
        ' Any length other than eight fails with the length outcome; only the first four
        ' characters, the year, are checked after this, never month or day.
        If sPYB_PYE.Length <> 8 Then
            sMessage = "The plan year begin date and the plan year end date must be eight characters in length if they are present"
            e = EFASTPrint2006.ePrintJobOutcome.InvalidPYB_PYELength
            didValidationFail = True
            Return True
        End If
        Dim aYear As String
        ' Example: a value starting "1900" parses to 1900, which is not above 1900, so it fails
        ' with InvalidPYB_PYEYear; "1901" passes. On failure the flag stays as the caller left it,
        ' which ValidateDataField sets to True.
        aYear = sPYB_PYE.Substring(0, 4)
        Try
            Dim i As Integer = Integer.Parse(aYear)
            If i <= 1900 Then
                sMessage = "The plan year begin date and the plan year end date must indicate a year greater than 1900"
                e = EFASTPrint2006.ePrintJobOutcome.InvalidPYB_PYEYear
                Return True
            Else
                didValidationFail = False
                Return True
            End If
        Catch ex As System.Exception
            ' A year that is not a number, such as "ABCD0101", gets the same message and outcome.
            ' didValidationFail stays True.
            sMessage = "The plan year begin date and the plan year end date must indicate a year greater than 1900"
            e = EFASTPrint2006.ePrintJobOutcome.InvalidPYB_PYEYear
            Return True
        End Try
    End Function

End Class
