Option Strict Off
Option Explicit On

''' <summary>
''' Exposed as a COM class. The three GUIDs below fix the identities that registered COM clients
''' bind to, so changing them breaks those clients.
''' </summary>
<ComClass(Page.ClassId, Page.InterfaceId, Page.EventsId)> _
Public Class Page
    ' ************************************************
    ' * Name:  Page
    ' * Purpose:
    ' *
    ' * A Page holds all Fields printed on a page
    ' ************************************************
    ' **** Public Constants
    Public Const ClassId As String = "0C367D6B-2006-47ef-A8DA-A8DD0CCDA796"
    Public Const InterfaceId As String = "8EE79A5A-2006-4ae7-9EC7-FB6B1C04953F"
    Public Const EventsId As String = "0E90A29C-2006-4c94-AB1B-1AA4C06B99D0"

    ' **** Private Variables
    Private _Fields As New Fields(Me)
    Private myEFAST_DS As DataSet
    ' Holds the page number
    Private _intPageNumber As Short
    ' Holds the form's ID
    Private _intFormID As Short
    ' Holds the form's name
    Private _strFormName As String
    ' Holds the page's header file
    Private _strPageHeader As String
    ' Holds the page's footer file
    Private _strPageFooter As String
    ' The Key (Form ID + Version Number)
    Private _Key As String
    ' Reference to the parent instance of the ENH
    Private _Parent As EFASTPrint2006
    ' The occurrence number of the schedule that this page belongs to. 
    ' 1 = first occurence of the schedule, 2 = second, etc..in a run of n schedules (See PrintJob class for how this is used)
    Private _intSchedule_Occurrence As Short
    ' The page number of this page in a series of pages identical in all attributes except the copy number.
    Private _intPage_Occurrence As Short
    ' The index of this page in the PrintJobs Collection of Pages
    Private _intPageIndex As Short
    ' Flag to flag whether or not the fields have been loaded
    Private _blnLoaded As Boolean
    ' Holds ID from database of page
    Private _intDBID As Integer
    ' The template file used by this page
    Private _intTemplateIndex As Short
    ' The printer tray # to be used to print this page!
    Private _sPrinterTray As String

    ''' <summary>
    ''' COM creation needs a public parameterless constructor. A page made this way has form ID and
    ''' page number 0 and no Parent until one is set.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ' **** Properties
    ' Page Number
    Public ReadOnly Property PageNumber() As Short
        Get
            PageNumber = _intPageNumber
        End Get
    End Property

    ' The page's parent form
    Public ReadOnly Property FormID() As Short
        Get
            FormID = _intFormID
        End Get
    End Property

    ' Fields Collection
    Public ReadOnly Property Fields(ByVal aDS As System.Data.DataSet) As Fields
        Get
            ' Once loaded, the cached collection is returned and aDS is ignored, so a different
            ' dataset passed later has no effect.
            If Me.Loaded Then
                Return Me._Fields
            End If
            ' A Nothing dataset is only traced here, and the load below still runs with it.
            If aDS Is Nothing Then
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim stacktrace As New StackTrace(True)
                    ' Frame 0 is the current method, so the trace names this getter.
                    Dim stackframe As StackFrame = stacktrace.GetFrame(0)
                    Call TraceWrapper.TracePrintCom("DA trace error: DS is nothing", TraceLevel.Error, stackframe.GetMethod.Name)
                End If
            End If
            If Load_Fields(Me.FormID, Me.PageNumber, aDS) Then
                Me._blnLoaded = True
                Fields = Me._Fields
            Else
                Me._blnLoaded = False
                Parent.RaiseMessage(EFAST.CONST_ERROR_10015)
                Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, EFAST.CONST_ERROR_10015(1), Now.ToString, EFASTPrint2006.ePrintJobOutcome.UnabletoLoadFieldsClass)
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim stacktrace As New StackTrace(True)
                    Dim stackframe As StackFrame = stacktrace.GetFrame(0)
                    Call TraceWrapper.TracePrintCom("Unable to load fields.", TraceLevel.Error, stackframe.GetMethod.Name)
                End If
            End If
        End Get
    End Property

    ' Header information. Usually the header would include a barcode field.
    Public Property PageHeader() As String
        Get
            PageHeader = _strPageHeader
        End Get
        Set(ByVal Value As String)
            _strPageHeader = Value
        End Set
    End Property

    ' Footer information.
    Public Property PageFooter() As String
        Get
            PageFooter = _strPageFooter
        End Get
        Set(ByVal Value As String)
            _strPageFooter = Value
        End Set
    End Property

    Public Property PrinterTray() As String
        Get
            PrinterTray = _sPrinterTray
        End Get
        Set(ByVal Value As String)
            _sPrinterTray = Value
        End Set
    End Property

    ' **** Friend Properties
    Friend Property FormName() As String
        Get
            FormName = _strFormName
        End Get
        Set(ByVal Value As String)
            _strFormName = Value
        End Set
    End Property

    ' The page_ preceded by the occurence number of the schedule 
    Friend Property Schedule_Occurrence() As Short
        Get
            Schedule_Occurrence = _intSchedule_Occurrence
        End Get
        Set(ByVal Value As Short)
            _intSchedule_Occurrence = Value
        End Set
    End Property

    ' The page number of this page in a series of pages identical in all attributes except the copy number.
    Friend Property Page_Occurrence() As Short
        Get
            Page_Occurrence = _intPage_Occurrence
        End Get
        Set(ByVal Value As Short)
            _intPage_Occurrence = Value
        End Set
    End Property

    ' Holds the index of this page in the PrintJobs Collection of Pages
    Friend Property PageIndex() As Short
        Get
            PageIndex = _intPageIndex
        End Get
        Set(ByVal Value As Short)
            _intPageIndex = Value
        End Set
    End Property

    ' The Key (Form ID + Version Number)
    Friend Property Key() As String
        Get
            Key = _Key
        End Get
        Set(ByVal Value As String)
            _Key = Value
        End Set
    End Property

    ' Reference to the parent instance of the ENH
    Friend Property Parent() As EFASTPrint2006
        Get
            Parent = _Parent
        End Get
        Set(ByVal Value As EFASTPrint2006)
            Try

                _Parent = Value
            Catch ex As Exception
                Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Parent of Fields class is not of type EFASTPrint2006", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InValidParentForFieldsClass)
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim stacktrace As New StackTrace(True)
                    Dim stackframe As StackFrame = stacktrace.GetFrame(0)
                    Call TraceWrapper.TracePrintCom("Unable to get parent of the page.", TraceLevel.Error, stackframe.GetMethod.Name)
                End If
            End Try
        End Set
    End Property

    Friend Property TemplateIndex() As Short
        Get
            TemplateIndex = _intTemplateIndex
        End Get
        Set(ByVal Value As Short)
            _intTemplateIndex = Value
        End Set
    End Property

    Friend ReadOnly Property Loaded() As Boolean
        Get
            Loaded = _blnLoaded
        End Get
    End Property

    ' **** Methods
    ' Populates the page with fields
    Private Function Load_Fields(ByVal FormID As Short, ByVal PageNumber As Short, ByVal aDS As DataSet) As Boolean
        Dim drs() As DataRow = Nothing ' This is the table collection.
        Dim dr As DataRow ' This is the table row.
        ' Handle Error 
        Try
            If aDS Is Nothing Then
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim stacktrace As New StackTrace(True)
                    Dim stackframe As StackFrame = stacktrace.GetFrame(0)
                    Call TraceWrapper.TracePrintCom("DA trace error: DS is nothing", TraceLevel.Error, stackframe.GetMethod.Name)
                End If
            End If
            ' The dataset is kept so the Add calls in the loop pass the same one to the getter.
            Me.myEFAST_DS = aDS
            ' Loaded is set before the loop because each Add goes through the Fields getter, which
            ' calls Load_Fields again while Loaded is False; without this the getter would recurse
            ' without end. It stays True if a later row throws, so the page keeps only the rows
            ' added so far.
            Me._blnLoaded = True

            ' For form 3 page 2 the filter reads "FormID = 3 and Page = 2". If no rows match, the
            ' page is loaded with no fields and True is still returned. A missing tblFields table
            ' or a Nothing dataset throws here.
            drs = Me.myEFAST_DS.Tables("tblFields").Select("FormID = " & CStr(FormID) & " and Page = " & CStr(PageNumber))
            For Each dr In drs
                ' Option Strict Off lets each column value convert to the Field parameter types at
                ' run time, and a failed conversion throws and ends the load. The fifth argument
                ' is True when FixedData is not empty.
                Me.Fields(Me.myEFAST_DS).Add(New Field(dr("FieldName"), dr("Length"), dr("Type"), dr("Format"), (Not dr("FixedData") = ""), dr("ElfFieldNumber"), dr("X0"), dr("Y0"), dr("X1"), dr("Y1"), dr("FontFace"), dr("FontSize"), dr("FieldSeq"), dr("InBarcode"), dr("DisplayLength"), dr("DisplayFormat"), dr("FixedData")))
                ' DisplayFormat is the display format of the field, such as for inserting commas in number fields
            Next dr
            Return True
        Catch ex As Exception
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim stacktrace As New StackTrace(True)
                Dim stackframe As StackFrame = stacktrace.GetFrame(0)
                Call TraceWrapper.TracePrintCom("Unable to load fields: " & ex.Message, TraceLevel.Error, stackframe.GetMethod.Name)
            End If
            ' Load_Fields either returns True or throws, and the exception leaves through the
            ' Fields getter to its caller.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Fields are not loaded here. The first Fields call loads them by this form ID and page
    ''' number.
    ''' </summary>
    Friend Sub New(ByVal NewFormID As Short, ByVal NewPageNumber As Short, ByVal NewParent As EFASTPrint2006, ByVal NewPageIndex As Short, ByVal NewKey As String, ByVal NewTemplateIndex As Short)
        _intFormID = NewFormID
        _intPageNumber = NewPageNumber
        _Parent = NewParent
        _intPageIndex = NewPageIndex
        _Key = NewKey
        ' The template file used by this page
        _intTemplateIndex = NewTemplateIndex
    End Sub
End Class
