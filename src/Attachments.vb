' Keeps an ordered, keyed set of Attachment objects on top of NameObjectCollectionBase and also
' presents it through the non-generic IList so callers can treat it as a list. The typed Add is
' the single insertion point: the IList Add and Insert first pass the value through ISValidType,
' which throws for null or non-Attachment values, then cast it with GetStrongType. Index lookups
' go through Item, which turns a bad index into Nothing, while IndexOf matches by reference. The
' parent given to the constructor is copied onto each attachment as it is added, and Dispose drops
' both that parent and all items.
Option Strict Off
Option Explicit On
Imports System.Collections.Specialized


<Microsoft.VisualBasic.ComClass("E3CED786-2006-4313-AE68-8436F2BD1CB4", "6912E66C-2006-4585-BCE0-04C41EC8DB0C", "54A35432-2006-4d40-85E2-82187BC2C23C")> _
Partial Public Class Attachments
    Inherits NameObjectCollectionBase
    Implements IDisposable, System.Collections.IList

    Public Const ClassId As String = "E3CED786-2006-4313-AE68-8436F2BD1CB4"
    Public Const InterfaceId As String = "6912E66C-2006-4585-BCE0-04C41EC8DB0C"
    Public Const EventsId As String = "54A35432-2006-4d40-85E2-82187BC2C23C"

    Private _Parent As Object
    Public ReadOnly Property Parent() As Object
        Get
            Return _Parent
        End Get
    End Property
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Only this constructor sets the parent; with the parameterless one Parent stays Nothing and
    ''' Add passes Nothing on to each attachment.
    ''' </summary>
    Public Sub New(ByVal parentObj As Object)
        _Parent = parentObj
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        _Parent = Nothing
        MyBase.BaseClear()

    End Sub

    Public Shadows Sub Remove(ByVal index As Integer)
        MyBase.BaseRemoveAt(index)
    End Sub

    Public Shadows Sub Clear()
        MyBase.BaseClear()
    End Sub

    ''' <summary>
    ''' Enumerates a snapshot array of the values, so changing the collection while looping does not
    ''' break the enumerator; keys are not included.
    ''' </summary>
    Public Shadows Function GetEnumerator() As System.Collections.IEnumerator
        Return MyBase.BaseGetAllValues.GetEnumerator
    End Function

    Public Function KeyExists(ByVal Key As String) As Boolean
        Return Not (MyBase.BaseGet(Key) Is Nothing)
    End Function

    ''' <summary>
    ''' Exposes the base class's protected read-only flag; while True, the base add, set, remove and
    ''' clear calls throw NotSupportedException.
    ''' </summary>
    Public Shadows Property IsReadOnly() As Boolean
        Get
            Return MyBase.IsReadOnly
        End Get
        Set(ByVal Value As Boolean)
            MyBase.IsReadOnly = Value
        End Set
    End Property
    Public Overloads Function Contains(ByVal value As Object) As Boolean
        ' A null value returns Nothing, which the Boolean return turns into False.
        If Not value Is Nothing Then
            Return Me.IndexOf(value) <> -1
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Compares by reference and scans the whole list without stopping, so an object stored twice
    ''' reports its last position: for [a, b, a], IndexOf(a) gives 2. Null or non-Attachment values
    ''' make ISValidType throw, and the Catch turns that into -1.
    ''' </summary>
    Public Overloads Function IndexOf(ByVal value As Object) As Integer
        Dim index As Integer = -1
        Try
            If ISValidType(value) Then
                Dim i As Integer
                For i = 0 To MyBase.BaseGetAllValues.Length - 1
                    If MyBase.BaseGetAllValues.GetValue(i) Is value Then
                        index = i
                    End If
                Next
            End If

        Catch ex As Exception
            index = -1
        End Try
        Return index
    End Function

    Private Overloads Function System_Collections_IList_Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
        ' ISValidType throws instead of returning False, so a bad value reaches the IList caller
        ' as ArgumentNullException or ArgumentException.
        If ISValidType(value) Then
            Return Me.Add(GetStrongType(value))
        End If
        Return Nothing
    End Function

    Private Function System_Collections_IList_Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
        ' Unlike the IList Add, validation errors here are swallowed and reported as not found.
        Try
            If ISValidType(value) Then
                Return Me.Contains(GetStrongType(value))
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Overloads Function System_Collections_IList_IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
        Try
            If ISValidType(value) Then
                Return Me.IndexOf(GetStrongType(value))
            Else
                Return -1
            End If
        Catch ex As Exception
            Return -1
        End Try

    End Function

    Private Property System_Collections_IList_Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return Me.Item(index)
        End Get
        Set(ByVal value As Object)
        End Set
    End Property

    Private Sub System_Collections_IList_Clear() Implements System.Collections.IList.Clear
        Me.Clear()
    End Sub

    Private Sub System_Collections_IList_Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
        ' The index argument is not used; a valid value is appended at the end through Add.
        If ISValidType(value) Then
            Me.Add(GetStrongType(value))
        End If
    End Sub

    Private ReadOnly Property System_Collections_IList_IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property System_Collections_IList_IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Return Me.IsReadOnly
        End Get

    End Property

    Private Sub System_Collections_IList_Remove(ByVal value As Object) Implements System.Collections.IList.Remove
        If ISValidType(value) Then
            Dim intIndex As Integer
            ' Because IndexOf matches by reference, only that same instance is removed; a value
            ' not in the collection is ignored.
            intIndex = Me.IndexOf(value)
            If intIndex <> -1 Then
                _RemoveAt(intIndex)
            End If
        End If
    End Sub

    Private Sub _RemoveAt(ByVal index As Integer)
        MyBase.BaseRemoveAt(index)
    End Sub

    Private Sub System_Collections_IList_RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
        _RemoveAt(index)
    End Sub

    Public Function Add(ByVal value As Attachment) As Integer
        ' The parent is assigned before the duplicate check, so even a rejected attachment has its
        ' Parent changed.
        value.Parent = Me.Parent
        If MyBase.BaseGet(value.Key) Is Nothing Then
            ' The stored key is file name, a dash, page index and current count run together:
            ' "a.pdf", page 3 with two items already present gives "a.pdf-32". The new item goes
            ' at the end, so Count - 1 is its index.
            MyBase.BaseAdd(value.FileName & "-" & value.PageIndex.ToString & MyBase.Count.ToString, value)
            Return MyBase.Count - 1
        Else
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim oTraceStack As New StackTrace(True)
                ' Frame 0 of a fresh StackTrace is the current method, so the trace entry is
                ' tagged with this method's name.
                Dim oTraceFrame As StackFrame = oTraceStack.GetFrame(0)
                TraceWrapper.TracePrintCom("The Key you are attempting to insert already exists in this collection.", TraceLevel.Error, oTraceFrame.GetMethod.Name)
            End If
            Throw New System.ArgumentException("The Key you are attempting to insert already exists in this collection")
        End If
    End Function

    ''' <summary>
    ''' Never returns False: it returns True or throws, and callers rely on the exception to reject
    ''' input.
    ''' </summary>
    Private Function ISValidType(ByVal value As Object) As Boolean
        If value Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim oTraceStack As New StackTrace(True)
                Dim oTraceFrame As StackFrame = oTraceStack.GetFrame(0)
                TraceWrapper.TracePrintCom("Null argument for field in attachement collection.", TraceLevel.Error, oTraceFrame.GetMethod.Name)
            End If

            Throw New ArgumentNullException("value", "Collection does not accept null members")
        End If
        If Not TypeOf value Is Attachment Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                Dim oTraceStack As New StackTrace(True)
                Dim oTraceFrame As StackFrame = oTraceStack.GetFrame(0)
                TraceWrapper.TracePrintCom("Argument is not type of attachment in  attachement collection.", TraceLevel.Error, oTraceFrame.GetMethod.Name)
            End If
            Throw New ArgumentException("Collection member must be of type Attachment", "value")
        End If
        Return True
    End Function

    ''' <summary>
    ''' CType throws InvalidCastException for anything but an Attachment, so callers run ISValidType
    ''' first.
    ''' </summary>
    Private Function GetStrongType(ByVal value As Object) As Attachment
        Return CType(value, Attachment)
    End Function

    Default Public Shadows Property Item(ByVal index As Integer) As Attachment
        Get
            ' A bad index makes BaseGet throw; the Catch returns Nothing instead, so callers must
            ' test for Nothing.
            Try
                'This will throw an error if the index is invalid
                Return GetStrongType(MyBase.BaseGet(index))
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
        Set(ByVal value As Attachment)
            Try
                ' BaseSet replaces the value at that position and keeps its existing key; failures
                ' are traced and rethrown as a plain Exception naming the index.
                MyBase.BaseSet(index, value)
            Catch ex As Exception
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim oTraceStack As New StackTrace(True)
                    Dim oTraceFrame As StackFrame = oTraceStack.GetFrame(0)
                    TraceWrapper.TracePrintCom("Unable to Get attachment - bad index" & ex.Message, TraceLevel.Error, oTraceFrame.GetMethod.Name)
                End If
                Throw New Exception("The index " & CStr(index) & " is invalid in the current collection!")
            End Try
        End Set
    End Property

    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return MyBase.Count
        End Get
    End Property

End Class
