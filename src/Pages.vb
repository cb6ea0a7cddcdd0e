' Keeps the ordered list of Page objects for a print job, built on ArrayList and exposed to COM.
' AddItem is the main entry point: it checks the page number against a range set for each form,
' reports a rejection through the parent EFASTPrint2006 object, looks up the page's template index
' in the tblTemplates table of the data set it is given, and appends a new Page. The last data set
' passed to AddItem is kept and later read by ValidateFieldData, which walks every field of every
' page and caches a passing result until the next AddItem. The typed Item property returns entries
' as Page, and ISValidType turns away null and non-Page values in the private helpers.
Option Strict On
Option Explicit On

''' <summary>
''' ComClass registers the class, its interface and its events under these three GUIDs, so COM
''' clients that were built against them depend on the values staying the same.
''' </summary>
<ComClass(Pages.ClassId, Pages.InterfaceId, Pages.EventsId)> _
Public Class Pages
    Inherits ArrayList
    Implements IDisposable

    Public Const ClassId As String = "8DAE5838-2006-4c6f-AF20-950AE7255C48"
    Public Const InterfaceId As String = "81607F97-2006-4a6d-A6C1-9AD2F577650F"
    Public Const EventsId As String = "045D2688-2006-4936-A35A-B9C5A0A58386"

    ''' <summary>
    ''' The numeric values are not just labels: AddItem turns them into text with CStr to build the
    ''' tblTemplates key. For example, ScheduleB (8) with page 2 gives "F8P2". Renumbering a member
    ''' changes which template row is found.
    ''' </summary>
    Enum FormTypes
        Form5500 = 2
        Form5500EZ = 4
        ScheduleA = 6
        ScheduleB = 8
        ScheduleC = 10
        ScheduleD = 12
        ScheduleE = 14
        ScheduleF = 16
        ScheduleH = 18
        ScheduleI = 20
        ScheduleR = 22
        ScheduleG = 24
        ScheduleP = 26
        ScheduleT = 28
        ScheduleSSA = 30
        SystemForms = 32
    End Enum
    ''' <summary>
    ''' Position of the page added most recently by AddItem. It starts at 0 and is not updated by
    ''' InsertPage or by any removal.
    ''' </summary>
    Private _intNewIndex As Integer
    ''' <summary>
    ''' Replaced on every AddItem call, so ValidateFieldData always reads the data set from the
    ''' latest call.
    ''' </summary>
    Private myEFAST_DS As DataSet
    ''' <summary>
    ''' Set only by the constructor that takes a parent. AddItem sends its rejection messages and
    ''' status events through it, and ValidateFieldData skips all checks while it is Nothing.
    ''' </summary>
    Private myParent As EFASTPrint2006
    ''' <summary>
    ''' Set only when every field on every page has passed. After that, ValidateFieldData returns
    ''' True at once without rechecking, until AddItem adds a page.
    ''' </summary>
    Private myHasFieldDataBeenValidated As Boolean = False

    ''' <summary>
    ''' Leaves Parent as Nothing. AddItem's rejection paths use Parent, and ValidateFieldData
    ''' returns True without checking while Parent is Nothing.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    Public ReadOnly Property Parent() As EFASTPrint2006
        Get
            Return myParent
        End Get
    End Property
    Public Sub New(ByVal parentObj As EFASTPrint2006)
        MyBase.New()

        myParent = parentObj
    End Sub
    ''' <summary>
    ''' Drops the parent reference and empties the list. Afterwards ValidateFieldData returns True
    ''' at once because myParent is Nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        myParent = Nothing

        Clear()
    End Sub
    ''' <summary>
    ''' Removes by position. The inherited Remove(Object) still removes by value, so an Integer
    ''' argument picks this overload.
    ''' </summary>
    Public Overloads Sub Remove(ByVal index As Integer)
        MyBase.RemoveAt(index)
    End Sub
    ''' <summary>
    ''' The key is read as a position, not a name: "2" checks the third entry. A non-numeric key
    ''' makes CInt throw, and a position outside 0 to Count-1 makes ArrayList throw. So this returns
    ''' False only when an existing slot holds Nothing.
    ''' </summary>
    Public Function KeyExists(ByVal Key As String) As Boolean
        Return (Not MyBase.Item(CInt(Key)) Is Nothing)
    End Function
    ''' <summary>
    ''' ISValidType either returns True or throws, so a null or non-Page value comes back from here
    ''' as an exception, not as a result.
    ''' </summary>
    Private Function _Add(ByVal value As Object) As Integer
        If ISValidType(value) Then
            Return (MyBase.Add(GetStrongType(value)))
        End If
    End Function
    ''' <summary>
    ''' Unlike _Add, this helper catches ISValidType's exceptions, so a null or non-Page value gives
    ''' False instead of an error. _IndexOf works the same way and gives -1.
    ''' </summary>
    Private Function _Contains(ByVal value As Object) As Boolean
        Try
            If ISValidType(value) Then
                Return (MyBase.Contains(GetStrongType(value)))
            End If
        Catch e As Exception
            Return (False)
        End Try
    End Function
    Private Function _IndexOf(ByVal value As Object) As Integer
        Try
            If ISValidType(value) Then
                Return (MyBase.IndexOf(GetStrongType(value)))
            End If
        Catch e As Exception
            Return (-1)
        End Try
    End Function
    ''' <summary>
    ''' The getter and setter both go through the class's own default Item property, which holds
    ''' Page values. The setter first passes the value through ISValidType, so a null or non-Page
    ''' value throws before anything is stored.
    ''' </summary>
    Private Property _Item(ByVal index As Integer) As Object
        Get
            Return (Me(index))
        End Get
        Set(ByVal Value As Object)
            If ISValidType(Value) Then
                Me(index) = GetStrongType(Value)
            End If
        End Set
    End Property
    Private Sub _Clear()
        MyBase.Clear()
    End Sub
    ''' <summary>
    ''' After the type check, the value goes into the list as given. ArrayList.Insert accepts
    ''' positions 0 to Count, with Count meaning the end.
    ''' </summary>
    Private Sub _Insert(ByVal index As Integer, ByVal value As Object)
        If ISValidType(value) Then
            MyBase.Insert(index, value)
        End If
    End Sub
    Private ReadOnly Property _IsFixedSize() As Boolean
        Get
            Return MyBase.IsFixedSize
        End Get
    End Property
    Private ReadOnly Property _IsReadOnly() As Boolean
        Get
            Return (MyBase.IsReadOnly)
        End Get
    End Property
    ''' <summary>
    ''' Looks up the position with the inherited IndexOf rather than _IndexOf, so the only
    ''' exceptions raised are ISValidType's checks on null or non-Page values. A value that is not
    ''' in the list is quietly ignored.
    ''' </summary>
    Private Sub _Remove(ByVal value As Object)
        If ISValidType(value) Then
            Dim index As Integer = IndexOf(value)

            If index <> -1 Then
                _RemoveAt(index)
            End If
        End If
    End Sub
    Private Sub _RemoveAt(ByVal index As Integer)
        MyBase.RemoveAt(index)
    End Sub

    ''' <summary>
    ''' Checks the page number against the form's range before anything is added. On a bad number or
    ''' unknown form it raises a message and a process-status event on Parent, traces the error and
    ''' returns Nothing. Otherwise it appends a Page and returns it.
    ''' </summary>
    Public Function AddItem(ByVal FormID As FormTypes, ByVal PageNumber As Short, ByVal aEFAST_DS_ As DataSet) As Page
        ' A null data set is only written to the trace here. It is not rejected, and it is still
        ' stored below.
        If aEFAST_DS_ Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("The data set being passed to AddItem is nothing (null)", TraceLevel.Error, sf.GetMethod.Name)
            End If
        End If
        ' The data set and the reset of the validated flag are set before the range checks, so a
        ' rejected call still replaces the stored data set and forces the next ValidateFieldData
        ' to recheck every page.
        myEFAST_DS = aEFAST_DS_
        myHasFieldDataBeenValidated = False
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TraceWrapper.TracePrintCom("Set the data set in AddItem", TraceLevel.Verbose, sf.GetMethod.Name)
        End If
        ' Allowed page numbers: 1 to 3 for Form5500, Form5500EZ, ScheduleC, ScheduleD and
        ' ScheduleE; 1 to 4 for ScheduleA, ScheduleG and ScheduleH; 1 to 5 for ScheduleB; 1 to 2
        ' for ScheduleI, ScheduleSSA, ScheduleT and SystemForms; exactly 1 for ScheduleP and
        ' ScheduleR.
        Select Case FormID
            Case FormTypes.Form5500
                ' Every rejection uses message 10002 and its own ePrintJobOutcome value, then
                ' leaves with Exit Function. The function result is then Nothing, and no page is
                ' added.
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Form5500")
                    Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid page number in Form5500", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinForm5500)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid page number for Form 5500 in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.Form5500EZ
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in Form5500EZ")
                    Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid page number in Form5500EZ", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinForm5500EZ)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid page number for Form 5500 EZ in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleA
                If PageNumber < 1 Or PageNumber > 4 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleA")
                    Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid page number in ScheduleA", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinScheduleA)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid page number for Schedule A in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleB
                If PageNumber < 1 Or PageNumber > 5 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleB")
                    Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid page number in ScheduleB", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinScheduleB)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid page number for Schedule B in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleC
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleC")
                    Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid page number in ScheduleC", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinScheduleC)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid page number for Schedule C in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleD
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleD")
                    Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid page number in ScheduleD", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinScheduleD)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid page number for Schedule D in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleE
                If PageNumber < 1 Or PageNumber > 3 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleE")
                    Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid page number in ScheduleE", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinScheduleE)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid page number for Schedule E in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleG
                If PageNumber < 1 Or PageNumber > 4 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleG")
                    Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid page number in ScheduleG", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinScheduleG)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid page number for Schedule G in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleH
                If PageNumber < 1 Or PageNumber > 4 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleH")
                    Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid page number in ScheduleH", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinScheduleH)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid page number for Schedule H in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleI
                If PageNumber < 1 Or PageNumber > 2 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleI")
                    Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid page number in ScheduleI", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinScheduleI)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid page number for Schedule I in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                    Exit Function
                End If
            ' Only page 1 is accepted. For example, page 0 or page 2 both take the rejection path.
            Case FormTypes.ScheduleP
                If PageNumber <> 1 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleP")
                    Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid page number in ScheduleP", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinScheduleP)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid page number for Schedule P in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleR
                If PageNumber <> 1 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleR")
                    Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid page number in ScheduleR", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinScheduleR)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid page number for Schedule R in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleSSA
                If PageNumber < 1 Or PageNumber > 2 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleSSA")
                    Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid page number in ScheduleSSA", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinScheduleSSA)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid page number for Schedule SSA in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.ScheduleT
                If PageNumber < 1 Or PageNumber > 2 Then
                    Parent.RaiseMessage(10002, "Invalid page number in ScheduleT")
                    Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid page number in ScheduleT", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinScheduleT)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid page number for Schedule T in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                    Exit Function
                End If
            Case FormTypes.SystemForms
                If PageNumber < 1 Or PageNumber > 2 Then
                    Parent.RaiseMessage(10002, "Invalid page number in System Forms")
                    Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid page number in System Forms", Now.ToString, EFASTPrint2006.ePrintJobOutcome.InvalidpagenumberinSystemForms)
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid page number for System Forms in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                    Exit Function
                End If
            ' Covers values that are outside the enum, and also ScheduleF, which has no Case of
            ' its own. These use message 10003 rather than 10002.
            Case Else
                Parent.RaiseMessage(10003, "Invalid form identification number")
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("Invalid form identification number in Pages.AddItem", TraceLevel.Error, sf.GetMethod.Name)
                End If
                Parent.RaiseProcessStatusEvent(CStr(Parent.ThePrintJobNumber), Parent.ThePrintJobName, "Invalid form identification number", Now.ToString, EFASTPrint2006.ePrintJobOutcome.Invalidformidentificationnumber)
                Exit Function
        End Select
        ' CStr on the enum gives its number, not its name. For example, FormTypes.ScheduleA (6)
        ' with PageNumber 3 gives the key "F6P3".
        Dim myTemplateKey As Object = "F" & CStr(FormID) & "P" & PageNumber.ToString
        ' Rows.Find searches on the table's primary key, so tblTemplates must have one defined. A
        ' key with no matching row gives Nothing.
        Dim drTL As DataRow = myEFAST_DS.Tables("tblTemplates").Rows.Find(myTemplateKey)
        ' Stays at the Short default of 0 when no template row matches, and the page is still
        ' created with that index.
        Dim shtTemplateIndex As Short
        If Not drTL Is Nothing Then
            shtTemplateIndex = CShort(drTL.Item("TemplateIndex"))
            If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Did not find row in data set tables", TraceLevel.Verbose, sf.GetMethod.Name)
            End If
        End If
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TraceWrapper.TracePrintCom("About to add page", TraceLevel.Verbose, sf.GetMethod.Name)
        End If
        ' Count is read before the Add, so it equals the new page's position. For example, adding
        ' ScheduleB page 2 to a list of 3 passes position 3 and the key "ScheduleB-2-3", using the
        ' enum name rather than its number.
        Me.Add(New Page(CShort(FormID), PageNumber, Parent, CShort(Count), FormID.ToString & "-" & PageNumber.ToString & "-" & Count, shtTemplateIndex))
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TraceWrapper.TracePrintCom("Successfully added page", TraceLevel.Verbose, sf.GetMethod.Name)
        End If
        ' Recorded after the Add. MyBase.Count - 1 is the new page's position, which is the same
        ' value passed to the Page above.
        _intNewIndex = MyBase.Count - 1
        If TraceWrapper.DoTrace(TraceLevel.Verbose) Then
            Dim st As New StackTrace(True)
            Dim sf As StackFrame = st.GetFrame(0)
            TraceWrapper.TracePrintCom("Set the page index", TraceLevel.Verbose, sf.GetMethod.Name)
        End If
        ' The typed Item getter returns the page just appended as a Page.
        Return Item(Count - 1)
    End Function
    ''' <summary>
    ''' A positive position goes to _Insert, and ArrayList throws if it is past Count. Position 0
    ''' inserts at the front when the list has entries and appends when it is empty. A negative
    ''' position leaves the list unchanged.
    ''' </summary>
    Friend Function InsertPage(ByVal NewPage As Page, ByVal AtIndex As Integer) As Object
        If AtIndex > 0 Then
            _Insert(AtIndex, NewPage)
        ElseIf AtIndex = 0 And MyBase.Count > 0 Then
            _Insert(AtIndex, NewPage)
        ElseIf AtIndex = 0 And MyBase.Count = 0 Then
            Add(NewPage)
        End If
    End Function
    ''' <summary>
    ''' Shadows the ArrayList indexer with a Page-typed one. The getter turns any failure, such as a
    ''' bad index or a non-Page entry, into Nothing, so callers must check for Nothing rather than
    ''' catch.
    ''' </summary>
    Default Public Shadows Property Item(ByVal index As Integer) As Page
        Get
            Try
                Return GetStrongType(MyBase.Item(index))
            Catch e As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal newValue As Page)
            ' The Page type of newValue already rules out other types. The catch handles an index
            ' outside 0 to Count-1, traces it, and rethrows as a plain Exception whose message
            ' includes the index, for example "The index 7 is invalid in the current collection!".
            Try
                MyBase.Item(index) = newValue
            Catch e As Exception
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("The index is invalid in the current collection.", TraceLevel.Error, sf.GetMethod.Name)
                End If
                Throw New Exception("The index " & index & " is invalid in the current collection!")
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Either returns True or throws: ArgumentNullException for Nothing and ArgumentException for
    ''' any value that is not a Page. The callers' If tests therefore never see False.
    ''' </summary>
    Private Function ISValidType(ByVal value As Object) As Boolean
        If value Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Value is nothing in ISValidType.", TraceLevel.Error, sf.GetMethod.Name)
            End If
            Throw New ArgumentNullException("value", "Collection does not accept null members")
        End If
        If Not TypeOf value Is Page Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Type of value is not page.", TraceLevel.Error, sf.GetMethod.Name)
            End If
            Throw New ArgumentException("Collection member must be of type Page", "value")
        End If
        Return True
    End Function
    ''' <summary>
    ''' CType throws InvalidCastException for a non-Page value. The Item getter catches that and
    ''' returns Nothing.
    ''' </summary>
    Private Function GetStrongType(ByVal value As Object) As Page
        Return CType(value, Page)
    End Function
    ''' <summary>
    ''' Gives the position AddItem last recorded, for callers that need it after AddItem returns.
    ''' </summary>
    Public ReadOnly Property NewIndex() As Integer
        Get
            Return _intNewIndex
        End Get
    End Property
    ''' <summary>
    ''' Same as the base Count. The shadowing Item property and AddItem read it to find the last
    ''' position.
    ''' </summary>
    Public Overrides ReadOnly Property Count() As Integer
        Get
            Count = MyBase.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns False as soon as one field reports invalid data. A passing result is cached in
    ''' myHasFieldDataBeenValidated, but a failing one is not, so the next call after a failure
    ''' walks every page again from the start.
    ''' </summary>
    Friend Function ValidateFieldData() As Boolean
        Dim Index As Integer
        Dim FL As Field
        Dim PG As Page

        ' With no data set or no parent there is nothing to check against, and the method reports
        ' success.
        If myEFAST_DS Is Nothing Then Return True
        If myParent Is Nothing Then Return True

        ' Skips the whole walk while the cache is set. Only AddItem clears it, so pages changed by
        ' other means are not rechecked.
        If myHasFieldDataBeenValidated = True Then Return True

        For Index = 0 To MyBase.Count - 1
            Try
                PG = CType(MyBase.Item(Index), Page)
                ' A missing or non-Page entry ends the check at once with True. Later pages are
                ' not examined, and the cache stays unset.
                If PG Is Nothing Then Return True
            Catch ex As Exception
                Return True
            End Try
            For Each FL In PG.Fields(myEFAST_DS)   'Call the method each time to force calculated value to be pulled from data set
                ' A Nothing field likewise stops the walk with True, and the pages after it go
                ' unchecked.
                If FL Is Nothing Then Return True
                If FL.IsFieldDataValid = False Then
                    Return False
                End If
            Next
        Next
        ' Reached only when every page and every field passed, so the cache is set only on a full
        ' clean walk.
        myHasFieldDataBeenValidated = True
        Return True
    End Function
End Class
