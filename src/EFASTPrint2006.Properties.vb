Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Data
Imports System.Diagnostics
Imports System.Reflection
Imports System.Resources
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms

Partial Public NotInheritable Class EFASTPrint2006
    Implements IDisposable

#Region "Private data members"

    'Contains all the pages of the document.  Use a filing's ConvertReportToString method to add a report's data to the Pages collection. (Format using ConvertReportToString method is synonymous with the Visual Basic 6 format previously used.)

#End Region

#Region "Public API"

    Public ReadOnly Property ThePrinter() As String
        Get
            Return Me.myPrinter
        End Get
    End Property

    Public Property ThePlanName() As String
        Get
            Return Me.myPlanName
        End Get
        Set(ByVal Value As String)
            ' Control characters are stripped before storing, so the getter can return a shorter
            ' string than was set.
            myPlanName = Me.ParseTextLineStrippingControlChars(Value)
        End Set
    End Property

    Public Property ThePrintJobIsReleased() As Boolean
        Get
            ' The shared flag overrides the stored value. When it is False, the field is forced to
            ' True on every read, which discards an earlier Set of False.
            If myWaitForStatusUpdateIndicator = False Then
                'Then it is always released!
                myPrintJobIsReleased = True
            End If
            Return myPrintJobIsReleased
        End Get
        Set(ByVal Value As Boolean)
            myPrintJobIsReleased = Value
        End Set
    End Property

    Public Property ThePlanNumber() As String
        Get
            Return myPlanNumber
        End Get
        Set(ByVal Value As String)
            myPlanNumber = Me.ParseTextLineStrippingControlChars(Value)
        End Set
    End Property

    Public Property TheEIN() As String
        Get
            Return myEIN
        End Get
        Set(ByVal Value As String)
            ' This stores into myEIN only. The EIN property keeps its own numeric, length-checked
            ' value in mstrEIN, so the two can differ.
            myEIN = Me.ParseTextLineStrippingControlChars(Value)
        End Set
    End Property

    'Returns a boolean value that reflects whether a separator page should be printed.
    Public Property ThePrintSeparatorPage() As Boolean
        Get
            Return (Me.myPrintSeparatorPage)
        End Get
        Set(ByVal Value As Boolean)
            Me.myPrintSeparatorPage = Value
        End Set
    End Property

    'Returns the print job name.
    Public Property ThePrintJobName() As String
        Get
            Return myPrintJobName
        End Get
        Set(ByVal Value As String)
            myPrintJobName = Value
            ' The StackTrace is built only when the level is enabled, which keeps the capture cost
            ' off the normal path. Frame 0 is this accessor, so the trace is tagged with the
            ' property's accessor name.
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("The print job name is " & myPrintJobName, TraceLevel.Verbose, frame.GetMethod().Name)
            End If
        End Set
    End Property

    'Returns the print job number.
    Public Property ThePrintJobNumber() As Int32
        Get
            ThePrintJobNumber = myPrintJobNumber
        End Get
        Set(ByVal Value As Int32)
            myPrintJobNumber = Value
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("The print job number is " & myPrintJobNumber, TraceLevel.Verbose, frame.GetMethod().Name)
            End If
        End Set
    End Property

    'Contains a boolean value that seems to suggest when the status has been updated.
    Public WriteOnly Property TheStatusIsUpdated() As Boolean
        Set(ByVal Value As Boolean)
            myStatusIsUpdated = Value
        End Set
    End Property

    'Returns the dataset containing the formatting instructions (special table).
    Public ReadOnly Property TheEFAST_DS() As DataSet
        Get
            TheEFAST_DS = EFASTPrint2006.myEFAST_DS
        End Get
    End Property

    'Returns the SpoolerResourceManager
    Public Property TheEFASTrm() As SpoolerResource
        Get
            Return EFASTrm
        End Get
        Set(ByVal Value As SpoolerResource)
            ' The message is written at Error level on every assignment, whether or not Value is
            ' Nothing.
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("The SpoolerResource is nothing.", TraceLevel.Error, frame.GetMethod().Name)
            End If

            EFASTrm = Value
        End Set
    End Property

    'Creates a pages object where pages can be assigned with eReport if required.
    Public ReadOnly Property Pages() As Pages
        Get
            ' Created on first access with this instance as owner, so every caller shares one
            ' collection for the life of the object.
            If _Pages Is Nothing Then
                _Pages = New Pages(Me)
            End If
            Return _Pages
        End Get
    End Property

#End Region

#Region "Accessors"

    Public Property VendorKey() As String
        Get
            Return m_VendorKey
        End Get
        Set(ByVal Value As String)
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                ' This logs the raw value, before control characters are removed. The second trace
                ' shows the stored form.
                TraceWrapper.TracePrintCom("Value passed in for the vendor key is " & Value, TraceLevel.Verbose, frame.GetMethod().Name)
            End If

            m_VendorKey = ParseTextLineStrippingControlChars(Value)

            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("Vendor key after stripping control characters is " & m_VendorKey, TraceLevel.Verbose, frame.GetMethod().Name)
            End If
        End Set
    End Property

    Public ReadOnly Property MsgNum() As Integer
        Get
            Return Me.m_MsgNum
        End Get
    End Property

    Public ReadOnly Property MsgDesc() As String
        Get
            Return Me.m_MsgDesc
        End Get
    End Property

    Public Property PrinterName() As String
        Get
            Return m_PrinterName
        End Get
        Set(ByVal Value As String)
            m_PrinterName = Value
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("Set the printer name to " & Me.m_PrinterName, TraceLevel.Verbose, frame.GetMethod().Name)
            End If
        End Set
    End Property

    Public Property PrinterTray() As String
        Set(ByVal Value As String)
            m_PrinterTray = Value
        End Set
        Get
            Return m_PrinterTray
        End Get
    End Property

    ''' <summary>
    ''' <para>
    ''' Enables or disables logging in the EFASTPrint class depending
    ''' on the value passed into the setter. Setting as component
    ''' property allows configurability.
    ''' </para>
    ''' </summary>
    ''' <value>
    ''' Boolean flag that determines whether logging is enabled or not.
    ''' </value>
    Public Property EnableLogging() As Boolean
        Set(ByVal Value As Boolean)
            m_EnableLogging = Value
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("The EnableLogging property is " & m_EnableLogging, TraceLevel.Verbose, frame.GetMethod().Name)
            End If
        End Set
        Get
            Return m_EnableLogging
        End Get
    End Property

    ''' <summary>
    ''' <para>
    ''' Determines location of where the logging files should be placed.
    ''' </para>
    ''' </summary>
    ''' <value>
    ''' String location that tells the EFASTPrint2006 class where to put
    ''' the log files.
    ''' </value>
    Public Property LogPath() As String
        Set(ByVal Value As String)
            myLoggingPath = Value
        End Set
        Get
            LogPath = myLoggingPath
        End Get
    End Property

    Public Property ImageLocation() As String
        Set(ByVal Value As String)
            m_strImageLocation = Value
        End Set
        Get
            Return m_strImageLocation
        End Get
    End Property

    Public Property CustomField() As String
        Set(ByVal Value As String)
            ' Values longer than 50 characters raise error 10010 here.
            If Value.Length > 50 Then
                Err.Raise(10010, "CustomField", "Maximum field length for custom field is 50.")
                Value = Left(Value, 50)
            End If
            ' The field is updated on every call, even when the ASCII check fails or the one-time
            ' block below has already run.
            m_strCustomField = Value
            If Me.Check_ASCII(Value) Then
                ' Only go through this code ONCE!
                Static bDoIt As Boolean
                If bDoIt Then Exit Property

                m_strCustomField = Value
                ' This assumes m_strSysInfo holds at least two characters and ends in a
                ' two-character line break. That break is replaced by the custom field plus a new
                ' break, e.g. "INFO" & CrLf with "ABC" becomes "INFOABC" & CrLf.
                m_strSysInfo = Left(m_strSysInfo, m_strSysInfo.Length - 2)
                m_strSysInfo = String.Concat(m_strSysInfo, m_strCustomField, ControlChars.NewLine)
                bDoIt = True
            End If
        End Set
        Get
            Return m_strCustomField
        End Get
    End Property

    Public Property DraftAlignment() As EFAST.DraftAlignmentValues
        Set(ByVal Value As EFAST.DraftAlignmentValues)
            m_intDraftAlign = Value
        End Set
        Get
            Return m_intDraftAlign
        End Get
    End Property

    Public Property DraftFontBold() As Boolean
        Set(ByVal Value As Boolean)
            m_blnDraftFontBold = Value
        End Set
        Get
            Return m_blnDraftFontBold
        End Get
    End Property

    Public Property DraftFontColor() As Integer
        Set(ByVal Value As Integer)
            m_intDraftFontColor = Value
        End Set
        Get
            Return m_intDraftFontColor
        End Get
    End Property

    Public Property DraftFontName() As String
        Set(ByVal Value As String)
            m_strDraftFontName = Value
        End Set
        Get
            Return m_strDraftFontName
        End Get
    End Property

    Public Property DraftFontSize() As Short
        Set(ByVal Value As Short)
            m_intDraftFontSize = Value
        End Set
        Get
            Return m_intDraftFontSize
        End Get
    End Property

    Public Property DraftMessage() As String
        Set(ByVal Value As String)
            m_strDraftMessage = Value
        End Set
        Get
            Return m_strDraftMessage
        End Get
    End Property

    Public ReadOnly Property Attachments() As Attachments
        Get
            If _Attachments Is Nothing Then
                ' Created lazily with this instance as owner, the same way as Pages.
                _Attachments = New Attachments(Me)
            End If
            Return _Attachments
        End Get
    End Property

    Public Property FilingName() As String
        Get
            Return Me.m_FilingName
        End Get
        Set(ByVal Value As String)
            ' If the ASCII check fails, the previous filing name is kept and no length message is
            ' raised here.
            If Me.Check_ASCII(Value) Then
                ' According to the 2006 spec, the FilingName field should be at most 30 characters long.
                If Len(Value) < 31 Then
                    m_FilingName = Value
                Else
                    Me.RaiseMessage(EFAST.CONST_ERROR_20007)
                End If
            End If
        End Set
    End Property

    Public Property Pin1() As String
        Get
            Return m_strPin1
        End Get
        Set(ByVal Value As String)
            ' Len returns 0 for Nothing, so Nothing passes this check and clears the PIN. A
            ' rejected value leaves the previous PIN unchanged.
            If Len(Value) <= 16 Then ' Is it less than or equal to the max allowable length (16)?
                ' Yes. Assign what is passed in to it.
                Me.m_strPin1 = Value
            Else
                ' A value greater than 16 characters was passed in.  The max allowable value is 16 characters.
                Me.RaiseMessage(1010, "Pin 1 has a length of " & Len(Value) & " where 16 or less is expected.")
            End If
        End Set
    End Property

    Public Property Pin2() As String
        Get
            Return m_strPin2
        End Get
        Set(ByVal Value As String)
            ' Same rule as Pin1: at most 16 characters, Nothing is accepted, and on rejection the
            ' old value stays.
            If Len(Value) <= 16 Then ' Is it less than or equal to the max allowable length (16)?
                ' Yes. Assign what is passed in to it.
                Me.m_strPin2 = Value
            Else
                ' A value greater than 16 characters was passed in.  The max allowable value is 16 characters.
                Me.RaiseMessage(1010, "Pin 2 has a length of " & Len(Value) & " where 16 or less is expected.")
            End If
        End Set
    End Property

    Public Property SignerID1() As String
        Get
            Return m_strSignerID1
        End Get
        Set(ByVal Value As String)
            ' IsNumeric accepts any string that converts to a number, including signs, decimal
            ' points and exponent forms. These pass as long as they are 9 characters or fewer.
            ' IsNumeric(Nothing) is False, so Nothing raises the "must be numeric" message.
            If IsNumeric(Value) Then
                ' Then it is OK to save a numeric value.
                If Len(Value) <= 9 Then
                    ' Yes. Assign what is passed in to it.
                    Me.m_strSignerID1 = Value
                Else
                    ' A value greater than 9 characters was passed in.  The max allowable value is nine characters.
                    Me.RaiseMessage(0, "Signer ID 1 has a length of " & Len(Value) & " where 9 or less is expected.")
                End If
            Else
                ' Then it must be a string! Don't assign it to us!
                Me.RaiseMessage(0, "Signer ID 1 must be numeric.")
            End If
        End Set
    End Property

    Public Property SignerID2() As String
        Get
            Return m_strSignerID2
        End Get
        Set(ByVal Value As String)
            ' Same rules as SignerID1: numeric by IsNumeric, at most 9 characters, and a rejected
            ' value keeps the old one.
            If IsNumeric(Value) Then
                ' Then it is OK to save a numeric value.
                If Len(Value) <= 9 Then
                    ' Yes. Assign what is passed in to it.
                    Me.m_strSignerID2 = Value
                Else
                    ' A value greater than 9 characters was passed in.  The max allowable value is nine characters.
                    Me.RaiseMessage(0, "Signer ID 2 has a length of " & Len(Value) & " where 9 or less is expected.")
                End If
            Else
                ' Then it must be a string! Don't assign it to us!
                Me.RaiseMessage(0, "Signer ID 2 must be numeric.")
            End If
        End Set
    End Property

    Public Property SoftwareDevIDCode() As String
        Get
            Return m_strSDID
        End Get
        Set(ByVal Value As String)
            ' Len(Nothing) is 0, so Nothing is accepted. Longer values raise 1010 and keep the
            ' previous code.
            If Len(Value) <= 3 Then ' Is it less than or equal to the max allowable length (3)?
                ' Yes. Assign what is passed in to it.
                Me.m_strSDID = Value
            Else
                ' A value greater than 3 characters was passed in.  The max allowable value is 3 characters.
                Me.RaiseMessage(1010, "Software Developer ID Code has a length of " & Len(Value) & " where 3 or less is expected.")
            End If
        End Set
    End Property

#End Region

#Region "Accessor methods"

    Public Property EFIN() As String
        Get
            Return Me.mstrEFIN
        End Get
        Set(ByVal Value As String)
            ' The check uses the value as passed. Unlike EIN, control characters are not stripped
            ' first, so they make the value fail IsNumeric.
            If IsNumeric(Value) Then
                If Len(Value) <= 6 Then ' Is it less than or equal to the max allowable length (6)?
                    ' Yes. Assign what is passed in to it.
                    Me.mstrEFIN = Value
                Else
                    ' A value greater than 6 characters was passed in.  The max allowable value is six characters.
                    Me.RaiseMessage(1010, "EFIN has a length of " & Len(Value) & " where 6 or less is expected.")
                End If
            Else
                Me.RaiseMessage(0, "EFIN must be numeric.")
            End If
        End Set
    End Property

    Public Property EIN() As String
        Get
            Return Me.mstrEIN
        End Get
        Set(ByVal Value As String)
            ' Stripping happens before both checks, so the length limit of 9 applies to the
            ' cleaned value.
            Value = ParseTextLineStrippingControlChars(Value)
            If IsNumeric(Value) Then
                If Len(Value) <= 9 Then ' Is it less than or equal to the max allowable length (9)?
                    ' Yes. Assign what is passed in to it.
                    mstrEIN = Value
                Else
                    ' A value greater than 9 characters was passed in.  The max allowable value is nine characters.
                    Me.RaiseMessage(1010, "EIN has a length of " & Len(Value) & " where 9 or less is expected.")
                End If
            Else
                Me.RaiseMessage(0, "EIN must be numeric.")
            End If
        End Set
    End Property

    Public Property RecordTypeIndicator() As EFAST.RecordType
        Get
            Return Me.mintRecordTypeIND
        End Get
        Set(ByVal Value As EFAST.RecordType)
            mintRecordTypeIND = Value
        End Set
    End Property

    Public Property TransmissionType() As EFAST.TransType
        Get
            Return mintTransType
        End Get
        Set(ByVal Value As EFAST.TransType)
            mintTransType = Value
        End Set
    End Property

    Public Property EncryptionKey() As String
        Get
            Return m_strEncryptionKey
        End Get
        Set(ByVal Value As String)
            m_strEncryptionKey = Value
        End Set
    End Property

    Public Property CreateDOL() As Boolean
        Get
            Return m_bCreateDOL
        End Get
        Set(ByVal Value As Boolean)
            m_bCreateDOL = Value
        End Set
    End Property

    Public Property ELFCreateLocation() As String
        Get
            Return m_ELFCreateLocation
        End Get
        Set(ByVal Value As String)
            m_ELFCreateLocation = Value
            ' The temp folder is formed by plain concatenation, so the location must end in a
            ' backslash. For example, "C:\Out\" gives "C:\Out\Temp\". The temp path is recomputed
            ' only through this setter.
            m_ELFTempCreateLocation = m_ELFCreateLocation & "Temp\"
        End Set
    End Property

#End Region

#Region "Dispose"

    Private Shared Function GetAssemblyPath() As String

        'Returns the directory where this assembly is located.
        Dim location As String = Assembly.GetExecutingAssembly().Location
        ' Holds the 1-based position of the last separator. It stays 0 if the path has none.
        Dim pos As Integer = 0

        ' The scan runs from the end, so the first match is the last separator.
        For i As Integer = Len(location) To 1 Step -1
            If Mid(location, i, 1) = "\" Or Mid(location, i, 1) = "/" Then
                pos = i
                Exit For
            End If
        Next

        If pos > 0 Then
            ' The trailing backslash is kept, e.g. "C:\App\EFAST.dll" gives "C:\App\". Callers
            ' append a file name directly.
            location = Left(location, pos)
        Else
            location = ""
        End If
        Return location
    End Function

    'This is Dispose inside the public-facing code.
    Friend Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
    End Sub

    Private Sub Dispose(ByVal Disposing As Boolean)
        ' myDisposed makes repeated calls do nothing.
        If Not myDisposed Then
            ' With Disposing False, nothing is released; the object is only marked disposed.
            If Disposing Then

                'Take objects out of memory.
                RemoveHandler myPD.PrintPage, AddressOf PD_PrintImage
                myPD.Dispose()
                myPD = Nothing
            End If
            myDisposed = True
        End If
    End Sub

#End Region

#Region "Pre-build functions"

    'Reads the dataset for formatting CONSTS/CONTROLS.  Returns whether the read was successful.
    Private Function SetTheDataSet(ByVal aEFASTPrint2006 As EFASTPrint2006) As Boolean

        'Should have done this as part of the build process (compiling in resource)
        Try
            ' The load runs once per process. Later calls on any instance skip to the trace below
            ' and return True.
            If EFASTPrint2006.myEFAST_DS Is Nothing Then
                aEFASTPrint2006.EFASTrm = SpoolerResourceManager.GetResourceManager("A print job name")
                myEFASTrm = New ResourceManager("EFAST.EFASTPRINT", aEFASTPrint2006.GetType().Assembly)
                Dim xml_data As String
                xml_data = CStr(myEFASTrm.GetObject("EFAST_DATA"))
                ' A missing resource is only traced here. GetBytes then throws on Nothing, the
                ' outer Catch returns False, and myEFAST_DS stays Nothing, so a later call retries
                ' the load.
                If xml_data Is Nothing Then
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim trace As New StackTrace(True)
                        Dim frame As StackFrame = trace.GetFrame(0)
                        TraceWrapper.TracePrintCom("XML formatting data missing.", TraceLevel.Error, frame.GetMethod().Name)
                    End If
                End If
                Dim buffer() As Byte
                buffer = System.Text.Encoding.UTF8.GetBytes(xml_data)
                Dim stream As New MemoryStream(buffer)
                ' The stream was built over this same buffer. This write copies identical bytes
                ' onto themselves and leaves the position at the end.
                stream.Write(buffer, 0, buffer.Length)
                ' Rewinding is needed because of the write above. Without it, ReadXml would start
                ' at the end of the stream and see no data.
                stream.Seek(0, SeekOrigin.Begin)
                buffer = Nothing
                ' The shared field is assigned before ReadXml runs. From here on, later calls
                ' treat the data as loaded.
                EFASTPrint2006.myEFAST_DS = New DataSet
                EFASTPrint2006.myEFAST_DS.ReadXml(stream)
                stream.Close()
                myEFASTrm.ReleaseAllResources()
                'Load the validation information
                Try
                    myValidationDS = New DataSet("FieldValidation")
                    ' The path relies on GetAssemblyPath returning a trailing backslash.
                    myValidationDS.ReadXml(EFASTPrint2006.GetAssemblyPath & "Validation.XML")
                    If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                        Dim trace As New StackTrace(True)
                        Dim frame As StackFrame = trace.GetFrame(0)
                        TraceWrapper.TracePrintCom("Loaded VALIDATION.XML", TraceLevel.Verbose, frame.GetMethod().Name)
                    End If
                Catch ex As Exception
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim trace As New StackTrace(True)
                        Dim frame As StackFrame = trace.GetFrame(0)
                        TraceWrapper.TracePrintCom("VALIDATION.XML file missing.", TraceLevel.Error, frame.GetMethod().Name)
                    End If
                    Dim strMsg As String = "Unable to locate the file VALIDATION.XML. Please place a copy of the VALIDATION.XML file into the same folder as the EFAST Print assembly."
                    strMsg &= vbCrLf
                    strMsg &= vbCrLf
                    strMsg &= "The EFAST Print assembly is unable to continue and will now terminate."
                    MsgBox(strMsg)
                    ' Application.Exit asks the Windows Forms message loops to close. It does not
                    ' stop this method, which reports the failed load.
                    Application.Exit()
                    Return False
                End Try
            End If
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("The number of tables in the data set is " & myEFAST_DS.Tables.Count, TraceLevel.Verbose, frame.GetMethod().Name)
            End If
            Return True
        Catch ex As Exception
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim trace As New StackTrace(True)
                Dim frame As StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("Unable to create XML formatting file: " & ex.Message, TraceLevel.Error, frame.GetMethod().Name)
            End If
            Return False
        End Try

    End Function

    ''' <summary>
    ''' This writes a validation dataset built from tblFields. The loader reads Validation.XML from
    ''' the assembly folder, not from the fixed path this writes to.
    ''' </summary>
    Private Sub GenerateValidation_XML()
        'This procedure looks at the range, datatype, and format properties of the data and applies any related validate actions to the Action property of the individual fields.
        Dim dr As DataRowView
        Try
            'Anche per la validazione utilizzo tblFields
            Dim myTable As DataTable
            myTable = myEFAST_DS.Tables("tblFields")
            Dim dvTblFields As New DataView(myTable)
            Dim intRow As Integer
            ' Only page 1 fields of type DATE with format YYYYMMDD are copied.
            dvTblFields.RowFilter = "(Page = '1' AND Type = 'DATE' AND Format = 'YYYYMMDD')"
            Dim ds As New DataSet("Validation")
            Dim dt As New DataTable("tblFields")
            Dim dr2 As DataRow
            For Each col As DataColumn In myTable.Columns
                ' Columns added by name alone are String columns, so copied values are stored as
                ' text.
                dt.Columns.Add(col.ColumnName)
            Next
            ' ValidationAction must stay the last column. The copy loop stops one short of it, and
            ' intRow is then pointed at it.
            dt.Columns.Add("ValidationAction")
            ds.Tables.Add(dt)
            Dim strAction As String
            For Each dr In dvTblFields
                dr2 = dt.NewRow
                For intRow = 0 To dt.Columns.Count - 2
                    dr2(intRow) = dr(intRow)
                Next
                intRow = dt.Columns.Count - 1
                If Not IsDBNull(dr("DisplayFormat")) Then
                    If CStr(dr("DisplayFormat")) = "0##" Then
                        strAction = dr2(intRow).ToString
                        ' Each action is appended as a "Name:Argument:Level|" token, so one field
                        ' can carry several actions.
                        strAction = strAction & "DisplayFormat:0##:Caution|"
                        dr2(intRow) = strAction
                    ElseIf CStr(dr("DisplayFormat")) = "0#-#######" Then
                        strAction = dr2(intRow).ToString
                        strAction = strAction & "DisplayFormat:0#-#######:Warning|"
                        dr2(intRow) = strAction
                    End If
                End If
                ' Every row that passes the RowFilter is page 1 and DATE, so this token is added
                ' to each copied row.
                If (dr("Page") Is Nothing = False And dr("Page") Is Nothing = False) AndAlso CStr(dr("Page")) = "1" And CStr(dr("TYPE")) = "DATE" Then
                    strAction = dr2(intRow).ToString
                    strAction = strAction & "PYB_PYE:X:Error|"
                    dr2(intRow) = strAction
                End If
                ' The Unknown token is a fallback for rows that gained no other action.
                If dr2(intRow) Is Nothing OrElse dr2(intRow).ToString.Length = 0 Then
                    strAction = dr2(intRow).ToString
                    strAction = strAction & "Unknown:X:Unknown|"
                    dr2(intRow) = strAction
                End If
                dt.Rows.Add(dr2)
            Next
            ds.WriteXml("C:\Validation.XML")
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

#End Region

    Friend Sub PrintFiling(ByVal ELFActivityToFollow As Boolean, ByVal theJobNumber As Integer, ByVal jobName As String, ByVal CompressImage As Boolean)

        ' This always passes True and False for the two trailing options of PrintFilingWithOpts.
        PrintFilingWithOpts(ELFActivityToFollow, theJobNumber, jobName, CompressImage, True, False)

    End Sub

End Class
