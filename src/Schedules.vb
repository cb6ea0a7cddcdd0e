' Keeps Schedule objects in a keyed name/value collection that is also exposed through IList, and
' numbers each schedule as it is added. Add stamps the schedule with the collection's parent and
' assigns a schedule occurrence: page "1" starts a new occurrence for its form, and any other page
' joins the latest one. It then assigns a page occurrence within that schedule occurrence and
' stores the schedule under a key built from form, page and position. The private IList members
' check values through ISValidType, which throws on null or non-Schedule values, and then forward
' to the public typed members. The occurrence scans read every stored item through Item, which
' returns Nothing instead of throwing on a bad index.
Option Explicit On
Imports System.Collections.Specialized
Public Class Schedules
    Inherits NameObjectCollectionBase
    Implements IDisposable
    Implements IList

    ''' <summary>
    ''' Index of the most recently added item, as returned by Add and exposed by NewIndex; it stays
    ''' 0 until the first Add.
    ''' </summary>
    Dim _intNewIndex As Int32
    ''' <summary>
    ''' Owner object handed to every Schedule added through Add; Dispose clears it.
    ''' </summary>
    Private _Parent As Object
    Public ReadOnly Property Parent() As Object
        Get
            Return _Parent
        End Get
    End Property
    Public Sub New(ByVal parentObj As Object)
        _Parent = parentObj
    End Sub
    ''' <summary>
    ''' Drops the parent reference and removes every entry from the collection.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _Parent = Nothing
        MyBase.BaseClear()
    End Sub
    Public Overloads Sub Remove(ByVal key As String)
        MyBase.BaseRemove(key)
    End Sub
    ''' <summary>
    ''' Removing by position shifts later items down by one, so an index kept from Add or NewIndex
    ''' may then point at a different schedule.
    ''' </summary>
    Public Overloads Sub Remove(ByVal index As Integer)
        MyBase.BaseRemoveAt(index)
    End Sub
    Public Overloads Sub Clear()
        MyBase.BaseClear()
    End Sub
    ''' <summary>
    ''' Enumerates an array of the stored values, so callers get Schedule objects rather than the
    ''' key strings the base enumerator yields.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return MyBase.BaseGetAllValues.GetEnumerator
    End Function
    ''' <summary>
    ''' Compares against the stored keys built in Add, such as "12-3-4", not against Schedule.Key.
    ''' </summary>
    Public Function KeyExists(ByVal Key As String) As Boolean
        Return MyBase.BaseGet(Key) IsNot Nothing
    End Function
    ''' <summary>
    ''' Passes straight through to the base flag; while it is True, the base add, remove and set
    ''' calls throw NotSupportedException.
    ''' </summary>
    Public Overloads Property IsReadOnly() As Boolean
        Get
            Return MyBase.IsReadOnly
        End Get
        Set(ByVal value As Boolean)
            MyBase.IsReadOnly = value
        End Set
    End Property
    '-------------------IList Methods/Properties-------------------
    Public Overloads Function Contains(ByVal value As Object) As Boolean
        Dim intIndex As Integer
        ' Null is answered here before IndexOf runs its type check.
        If value Is Nothing Then Return False
        intIndex = IndexOf(value)
        If intIndex <> -1 Then
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Matches by reference, not by equal field values, and scans every entry so the last match
    ''' wins. A null, a non-Schedule value or no match gives -1, because the type check's exception
    ''' is caught.
    ''' </summary>
    Public Overloads Function IndexOf(ByVal value As Object) As Integer
        Dim intIndex As Integer = -1
        Try
            If ISValidType(value) Then
                For i As Integer = 0 To CInt(MyBase.BaseGetAllValues.Length - 1)
                    If MyBase.BaseGetAllValues.GetValue(i) Is value Then intIndex = i
                Next
            End If
        Catch ex As Exception
            intIndex = -1
        End Try
        Return intIndex
    End Function
    ''' <summary>
    ''' ISValidType either returns True or throws, so a null or wrong value reaches the IList caller
    ''' as an exception.
    ''' </summary>
    Private Function _Add(ByVal value As Object) As Integer Implements IList.Add
        If ISValidType(value) Then
            Return Add(GetStrongType(value))
        End If
    End Function
    Private Function _Contains(ByVal value As Object) As Boolean Implements IList.Contains
        Try
            If ISValidType(value) Then
                Return Contains(GetStrongType(value))
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Function _IndexOf(ByVal value As Object) As Integer Implements IList.IndexOf
        Try
            If ISValidType(value) Then Return IndexOf(GetStrongType(value))
        Catch ex As Exception
            Return -1
        End Try
    End Function
    ''' <summary>
    ''' On set, an invalid value throws from ISValidType before anything changes.
    ''' </summary>
    Private Property _Item(ByVal index As Integer) As Object Implements IList.Item
        Get
            Return Item(index)
        End Get
        Set(ByVal value As Object)
            If ISValidType(value) Then
                Item(index) = GetStrongType(value)
            End If
        End Set
    End Property
    Private Sub _Clear() Implements IList.Clear
        Clear()
    End Sub
    Private Sub _Insert(ByVal index As Integer, ByVal value As Object) Implements IList.Insert
        If ISValidType(value) Then
            MyBase.BaseAdd(CStr(value.Key), value)
        End If
    End Sub
    ''' <summary>
    ''' The list grows and shrinks through Add and Remove.
    ''' </summary>
    Private ReadOnly Property _IsFixedSize() As Boolean Implements IList.IsFixedSize
        Get
            Return False
        End Get
    End Property
    Private ReadOnly Property _IsReadOnly() As Boolean Implements IList.IsReadOnly
        Get
            Return IsReadOnly
        End Get
    End Property
    ''' <summary>
    ''' Removes the position of this same instance; a Schedule not in the collection is ignored.
    ''' </summary>
    Private Sub _Remove(ByVal value As Object) Implements IList.Remove
        If ISValidType(value) Then
            Dim intIndex As Integer = IndexOf(value)
            If intIndex <> -1 Then
                _RemoveAt(intIndex)
            End If
        End If
    End Sub
    Private Sub _RemoveAt(ByVal index As Integer) Implements IList.RemoveAt
        MyBase.BaseRemoveAt(index)
    End Sub
    ''' <summary>
    ''' Occurrence numbers depend on what is already stored, so the order of Add calls decides them.
    ''' A schedule whose Key() already has an entry is traced and rejected with ArgumentException.
    ''' </summary>
    Public Function Add(ByVal value As Schedule) As Integer
        Dim lngSchOccur As Int64
        Dim lngPageOccur As Int64
        Dim MyKey As String
        ' Parent is set even when the add then fails on a duplicate key.
        value.Parent = Parent
        If MyBase.BaseGet(value.Key) Is Nothing Then
            ' Example: form 5 already holds occurrences 1 and 2, so page "1" gets 3 and page "2"
            ' gets 2.
            If CDbl(value.PageNumber) = 1.0 Then
                lngSchOccur = GetMaxSchOccur(value.FormID) + 1
            Else
                lngSchOccur = GetMaxSchOccur(value.FormID)
                ' A later page that arrives before any page "1" of its form still gets occurrence
                ' 1 rather than 0.
                If lngSchOccur = 0 Then lngSchOccur = 1
            End If
            value.Schedule_Occurrence = lngSchOccur
            ' page occurrences are counted per schedule occurrence so that pages spanning several schedules index correctly

            lngPageOccur = GetMaxPageOccur(value.FormID, lngSchOccur, value.PageNumber) + 1
            ' Example: form 5, occurrence 2, page "2" already stored once with page occurrence 1,
            ' so this one gets 2.
            value.Page_Occurrence = lngPageOccur
            ' The duplicate check above tests value.Key, while the key stored here is built
            ' separately from FormID, page number and current count, each after a "-". Form 12,
            ' page "3", count 4 gives "12-3-4".
            MyKey = value.FormID.ToString & "-" & value.PageNumber.ToString & "-" & MyBase.Count.ToString
            ' The count is read before BaseAdd, so the suffix equals the index the new item is
            ' about to take.
            MyBase.BaseAdd(MyKey, value)
            ' BaseAdd appends, so Count - 1 is the position just filled.
            _intNewIndex = MyBase.Count - 1
            Return _intNewIndex
        Else
            ' The trace is written only when some listener's level reaches Error; the exception is
            ' thrown either way.
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                'Generate a stack trace showing where the code is being run from
                Dim st As StackTrace = New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                'Trace the program information together with the stack info
                TraceWrapper.TracePrintCom("The Key you are attempting to insert already exists in this collection", _
                    TraceLevel.Error, sf.GetMethod.Name)
            End If
            Throw New ArgumentException("The Key you are attempting to insert already exists in this collection")
        End If
    End Function
    ''' <summary>
    ''' Default property, so schedules(i) reads through here. A bad index is traced and yields
    ''' Nothing, and the occurrence scans rely on every index from 0 to Count - 1 being valid.
    ''' </summary>
    Public Default Overloads Property Item(ByVal index As Integer) As Schedule
        Get
            Try
                Return GetStrongType(MyBase.BaseGet(index))
            Catch ex As Exception
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    'Generate a stack trace showing where the code is being run from
                    Dim st As StackTrace = New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    'Trace the program information together with the stack info
                    TraceWrapper.TracePrintCom("The Key you are attempting to insert already exists in this collection", _
                        TraceLevel.Error, sf.GetMethod.Name)
                End If
                Return Nothing
            End Try
        End Get
        Set(ByVal value As Schedule)
            Try
                ' Replaces the value at this position and keeps its key; unlike Add, it does not
                ' set Parent or the occurrence numbers. A failure is rethrown as a plain Exception
                ' whose message names the index.
                MyBase.BaseSet(index, value)
            Catch ex As Exception
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    'Generate a stack trace showing where the code is being run from
                    Dim st As StackTrace = New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    'Trace the program information together with the stack info
                    TraceWrapper.TracePrintCom("The index " & CStr(index) & " is invalid in the current collection: " & _
                        ex.Message, TraceLevel.Error, sf.GetMethod.Name)
                End If
                Throw New System.Exception("The index " & CStr(index) & " is invalid in the current collection!")
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Never returns False: it returns True, or throws ArgumentNullException for null and
    ''' ArgumentException for other types.
    ''' </summary>
    Private Function ISValidType(ByVal value As Object) As Boolean
        If value Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                'Generate a stack trace showing where the code is being run from
                Dim st As StackTrace = New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                'Trace the program information together with the stack info
                TraceWrapper.TracePrintCom("Value is nothing in ISValidType.", TraceLevel.Error, sf.GetMethod.Name)
            End If
            Throw New ArgumentNullException("value", "Collection does not accept null members")
        End If
        If Not TypeOf value Is Schedule Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                'Generate a stack trace showing where the code is being run from
                Dim st As StackTrace = New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                'Trace the program information together with the stack info
                TraceWrapper.TracePrintCom("Value is not type of schedule in ISValidType.", TraceLevel.Error, sf.GetMethod.Name)
            End If
            Throw New ArgumentException("Collection member must be of type Schedule", "value")
        End If
        Return True
    End Function
    ''' <summary>
    ''' CType throws InvalidCastException for anything that is not a Schedule, which is why callers
    ''' run ISValidType first.
    ''' </summary>
    Private Function GetStrongType(ByVal value As Object) As Schedule
        Return CType(value, Schedule)
    End Function
    Public ReadOnly Property NewIndex() As Int32
        Get
            Return _intNewIndex
        End Get
    End Property
    ''' <summary>
    ''' Returns 0 when the form has no stored schedule, and Add turns that into occurrence 1.
    ''' </summary>
    Private Function GetMaxSchOccur(ByVal intFormID As Int32) As Int64
        Dim i As Int64
        Dim lngOccur As Int64 = 0
        For i = 0 To Count - 1
            If Item(CInt(i)).FormID = intFormID AndAlso Item(CInt(i)).Schedule_Occurrence > lngOccur Then
                lngOccur = Item(CInt(i)).Schedule_Occurrence
            End If
        Next
        Return lngOccur
    End Function
    ''' <summary>
    ''' Page numbers are compared as strings, so "02" and "2" count as different pages.
    ''' </summary>
    Private Function GetMaxPageOccur(ByVal intFormID As Int32, ByVal lngSchOccur As Int64, ByVal lngPageNum As String) As Int64
        Dim i As Int64
        Dim lngOccur As Int64 = 0
        For i = 0 To Count - 1
            If Item(CInt(i)).FormID = intFormID And Item(CInt(i)).Schedule_Occurrence = lngSchOccur AndAlso Item(CInt(i)).PageNumber = lngPageNum AndAlso Item(CInt(i)).Page_Occurrence > lngOccur Then
                lngOccur = Item(CInt(i)).Page_Occurrence
            End If
        Next
        Return lngOccur
    End Function
End Class

''' <summary>
''' Holds one form page; both occurrence numbers stay 0 from construction until Add fills them in.
''' </summary>
Public Class Schedule
    Dim mvarFormID As Int32
    Dim mvarPageNumber As String
    Dim mvarPage_Occurance As Int64
    Dim mvarSchedule_Occurance As Int64

    Private _Key As String
    Private _Parent As Object
    Property Schedule_Occurrence() As Int64
        Get
            Return mvarSchedule_Occurance
        End Get
        Set(ByVal value As Int64)
            'SET Schedule_Occurrence Property Value
            mvarSchedule_Occurance = value
        End Set
    End Property
    Property Page_Occurrence() As Int64
        Get
            Return mvarPage_Occurance
        End Get
        Set(ByVal value As Int64)
            'SET Page_Occurrence Property Value
            mvarPage_Occurance = value
        End Set
    End Property
    Property PageNumber() As String
        Get
            Return mvarPageNumber
        End Get
        Set(ByVal value As String)
            mvarPageNumber = value
        End Set
    End Property
    Property FormID() As Integer
        Get
            Return mvarFormID
        End Get
        Set(ByVal value As Integer)
            mvarFormID = value
        End Set
    End Property
    ''' <summary>
    ''' This is the value Add tests for duplicates; it is separate from the key Add stores the entry
    ''' under.
    ''' </summary>
    Public Function Key() As String
        Return _Key
    End Function
    ''' <summary>
    ''' Add overwrites this with the collection's parent.
    ''' </summary>
    Public Property Parent() As Object
        Get
            Return _Parent
        End Get
        Set(ByVal value As Object)
            _Parent = value
        End Set
    End Property
    ''' <summary>
    ''' Sets only the form ID and page number. PageNumber must be numeric text, because Add converts
    ''' it with CDbl.
    ''' </summary>
    Sub New(ByVal NewFormID As Int32, ByVal NewPageNumber As String)
        mvarFormID = NewFormID
        mvarPageNumber = NewPageNumber
    End Sub

End Class
