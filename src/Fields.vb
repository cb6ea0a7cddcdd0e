Option Explicit On
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports System.Runtime.InteropServices
<ComClass(Fields.ClassId, Fields.InterfaceId, Fields.EventsId)> _
Partial Public Class Fields : Inherits Collections.Specialized.NameObjectCollectionBase
    Implements System.Collections.IList, IDisposable

    'CLSID for this class
    Public Const ClassId As String = "FBB6BE5A-2006-4bb0-9E3C-C116EC35011D"
    'Interface ID of the COM class interface
    Public Const InterfaceId As String = "7E5EBEDD-2006-494f-A17D-BF3EE7C3A75F"
    'Events ID of the COM events interface
    Public Const EventsId As String = "67AE4F7E-2006-49f9-A8B3-12D47C408D29"

#Region "Private member variables and methods"

    ''' <summary>
    ''' Held as Object so any owner can be passed. Add copies this reference onto each Field it
    ''' accepts.
    ''' </summary>
    Private _Parent As Object
#End Region
#Region "Public Properties"
    Public ReadOnly Property Parent() As Object
        Get
            Return _Parent
        End Get
    End Property
#End Region

#Region "Constructor and Deconstructor"
    Public Sub New()
        MyBase.New()
    End Sub
    'create a generic cast as system.object for the parent
    Public Sub New(ByVal parentObj As Object)
        MyBase.New()
        _Parent = parentObj
    End Sub

    'Releases the parent reference and clears the collection
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' The parent reference is dropped and the table emptied. The Field objects themselves are
        ' not disposed here.
        _Parent = Nothing
        Me.BaseClear()
    End Sub

#End Region

    ''' <summary>
    ''' Removes a Field object from the current collection by key
    ''' </summary>
    ''' <param name="key">The key of the Field object to remove</param>
    Public Overloads Sub Remove(ByVal key As String)
        MyBase.BaseRemove(key)
    End Sub

    ''' <summary>
    ''' Removes a Field object from the current collection by index
    ''' </summary>
    ''' <param name="index">The index of the Field object to remove</param>
    Public Overloads Sub Remove(ByVal index As Integer)
        MyBase.BaseRemoveAt(index)
    End Sub

    ''' <summary>
    ''' Removes all of the Field objects from the current collection
    ''' </summary>
    Public Overloads Sub Clear()
        MyBase.BaseClear()
    End Sub
    ''' <summary>
    ''' Returns an enumerator over the Field objects in the current collection
    ''' </summary>
    ''' <returns>A new collection enumerator</returns>
    Public Overloads Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' BaseGetAllValues builds a new array of the values, so the enumerator does not see adds
        ' or removes made during the loop.
        Return MyBase.BaseGetAllValues().GetEnumerator()
    End Function

    ''' <summary>
    ''' Used to see if a Field key currently exists in the system
    ''' </summary>
    ''' <param name="Key">Key value for the Field object the method is looking for</param>
    ''' <returns>True if a Field object with the key exists</returns>
    Public Function KeyExists(ByVal Key As String) As Boolean
        ' BaseGet returns Nothing both for a missing key and for a key stored with a Nothing
        ' value, so both report False.
        Return (Not Me.BaseGet(Key) Is Nothing)

    End Function
    Public Property IsReadOnly() As Boolean
        Get
            Return MyBase.IsReadOnly


        End Get
        Set(ByVal Value As Boolean)
            ' Setting True makes the base class throw NotSupportedException on later BaseAdd,
            ' BaseRemove, BaseSet and BaseClear calls.
            MyBase.IsReadOnly = Value
        End Set
    End Property
    Public Overloads Function Contains(ByVal value As System.Object) As Boolean
        ' A Nothing value stops before IndexOf. A non-Field value makes IndexOf return -1, so the
        ' result is False.
        If Not value Is Nothing AndAlso Me.IndexOf(value) <> -1 Then
            Return True
        End If
        ' Nothing converts to False for a Boolean return.
        Return Nothing
    End Function


    Public Overloads Function IndexOf(ByVal value As System.Object) As Integer

        ' The match uses Is, so it is by object reference and not by key. A different Field object
        ' with the same key is not found.
        IndexOf = -1

        Try

            If ISValidType(value) Then
                Dim z As Integer

                ' The loop continues after a match, so an object stored under two keys reports its
                ' last index.
                For z = 0 To Me.BaseGetAllValues.Length - 1
                    If Me.BaseGetAllValues.GetValue(z) Is value Then
                        IndexOf = z
                    End If

                Next
            End If

        Catch ex As Exception
            ' A Nothing or non-Field value throws inside ISValidType and ends here as -1 instead
            ' of propagating.
            IndexOf = -1

        End Try

    End Function

    ''' <summary>
    ''' Nothing or a non-Field value throws before the typed Add runs. After that, Add's
    ''' duplicate-key rule applies.
    ''' </summary>
    Private Function System_Collections_IList_Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
        If ISValidType(value) Then
            Return (Add(GetStrongType(value)))
        End If
        Return Nothing
    End Function
    Private Function System_Collections_IList_Contains(ByVal value As Object) As Boolean _
    Implements System.Collections.IList.Contains
        Try
            If ISValidType(value) Then
                System_Collections_IList_Contains = Contains(GetStrongType(value))
            End If

        Catch ex As Exception
            ' Exceptions from ISValidType for invalid input end here as False.
            System_Collections_IList_Contains = False
        End Try

    End Function
    Private Function System_Collections_IList_IndexOf(ByVal value As Object) As Integer _
    Implements System.Collections.IList.IndexOf


        Try
            If Me.ISValidType(value) Then
                System_Collections_IList_IndexOf = Me.IndexOf(Me.GetStrongType(value))
            End If

        Catch ex As Exception
            ' A Nothing or non-Field value ends here as -1.
            System_Collections_IList_IndexOf = -1

        End Try

    End Function

    Private Property System_Collections_IList_Item(ByVal index As Integer) As Object _
    Implements System.Collections.IList.Item
        Get
            ' A bad index comes back as Nothing after tracing, because the ItemByIndex getter
            ' catches the error.
            Return Me.ItemByIndex(index)
        End Get
        Set(ByVal Value As Object)
            If Me.ISValidType(Value) Then
                ' Replacing by position keeps the existing key, so the stored key can differ from
                ' the new Field's own Key.
                Me.ItemByIndex(index) = GetStrongType(Value)
            End If
        End Set
    End Property
    Private Sub System_Collections_IList_Clear() Implements System.Collections.IList.Clear
        Clear()
    End Sub
    Private Sub System_Collections_IList_Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
        If Me.ISValidType(value) Then
            ' The index is not used. The Field is appended through Add, with its duplicate-key
            ' rule and Parent.
            Me.Add(GetStrongType(value))
        End If
    End Sub
    Private ReadOnly Property System_Collections_IList_IsFixedSize() As Boolean Implements Collections.IList.IsFixedSize
        Get
            Return False
        End Get
    End Property

    Private ReadOnly Property System_Collections_IList_IsReadOnly() As Boolean Implements Collections.IList.IsReadOnly
        Get
            Return Me.IsReadOnly
        End Get
    End Property
    Private Sub System_Collections_IList_Remove(ByVal value As Object) Implements Collections.IList.Remove
        If Me.ISValidType(value) Then
            Dim intIndex As Integer
            intIndex = Me.IndexOf(value)
            If intIndex <> -1 Then _RemoveAt(intIndex)
        End If
    End Sub

    Private Sub _RemoveAt(ByVal index As Integer)
        MyBase.BaseRemoveAt(index)
    End Sub

    Private Sub System_Collections_IList_RemoveAt(ByVal index As Integer) Implements Collections.IList.RemoveAt
        _RemoveAt(index)

    End Sub


    ''' <summary>
    ''' ItemByKey is used to get a reference to a Field object in the collection
    ''' </summary>
    ''' <value>Key of the Field that identifies the object to be returned</value>
    ''' <returns>Field object specified by the parameter <i>key</i></returns>
    Default Public Property ItemByKey(ByVal key As String) As Field
        Get
            Try
                ' A missing key gives Nothing from BaseGet, and CType passes Nothing through, so
                ' this returns Nothing without reaching the Catch.
                ItemByKey = GetStrongType(Me.BaseGet(key))

            Catch ex As Exception
                If TraceWrapper.DoTrace(Diagnostics.TraceLevel.Error) Then
                    Dim trace As New Diagnostics.StackTrace(True)
                    Dim frame As Diagnostics.StackFrame = trace.GetFrame(0)
                    TraceWrapper.TracePrintCom("ItemByKey unable to get strong type: " & ex.Message, Diagnostics.TraceLevel.Error, frame.GetMethod.Name)
                End If
                ItemByKey = Nothing
            End Try

        End Get
        Set(ByVal Value As Field)
            Try

                ' BaseSet by key overwrites the first entry with that key or appends a new one
                ' when the key is absent. Failures are rethrown as a plain Exception that does not
                ' carry the original.
                Me.BaseSet(key, Value)

            Catch ex As Exception
                If TraceWrapper.DoTrace(Diagnostics.TraceLevel.Error) Then
                    Dim trace As New Diagnostics.StackTrace(True)
                    Dim frame As Diagnostics.StackFrame = trace.GetFrame(0)
                    TraceWrapper.TracePrintCom("The key " & key & " is invalid in the current collection: " & ex.Message, Diagnostics.TraceLevel.Error, frame.GetMethod.Name)
                End If
                Throw New Exception("The key " & key & " is invalid in the current collection!")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' This property is used to get a reference to a Field object in the current collection
    ''' </summary>
    ''' <value>Index number of the Field to be manipulated</value>
    ''' <returns>Field object at the index specified in the <i>index</i> parameter</returns>
    Public Property ItemByIndex(ByVal index As Integer) As Field
        Get
            Try
                ' An index outside 0 to Count-1 throws inside BaseGet and is returned as Nothing.
                ItemByIndex = GetStrongType(Me.BaseGet(index))

            Catch ex As Exception
                If TraceWrapper.DoTrace(Diagnostics.TraceLevel.Error) Then
                    Dim trace As New Diagnostics.StackTrace(True)
                    Dim frame As Diagnostics.StackFrame = trace.GetFrame(0)
                    TraceWrapper.TracePrintCom("Unable to get strong type: " & ex.Message, Diagnostics.TraceLevel.Error, frame.GetMethod.Name)
                End If
                ItemByIndex = Nothing
            End Try

        End Get
        Set(ByVal Value As Field)
            Try
                ' The index setter never adds. An index outside 0 to Count-1 is reported as
                ' invalid.
                Me.BaseSet(index, Value)
            Catch ex As Exception
                If TraceWrapper.DoTrace(Diagnostics.TraceLevel.Error) Then
                    Dim trace As New Diagnostics.StackTrace(True)
                    Dim frame As Diagnostics.StackFrame = trace.GetFrame(0)
                    TraceWrapper.TracePrintCom("The index " & index & " is invalid in the current collection: " & ex.Message, Diagnostics.TraceLevel.Error, frame.GetMethod.Name)
                End If
                Throw New Exception("The index " & index & " is invalid in the current collection!")
            End Try
        End Set
    End Property

    ''' <summary>
    ''' This method is used to add a Field object to the current collection.
    ''' </summary>
    ''' <param name="value">Field to be added to the current collection</param>
    ''' <returns>Position of the object in the current collection</returns>
    Public Function Add(ByVal value As Field) As Integer
        ' The default NameObjectCollectionBase keys are case-insensitive, so "Field1" and "FIELD1"
        ' count as the same key here.
        If MyBase.BaseGet(value.Key()) Is Nothing Then
            value.Parent = Me.Parent
            MyBase.BaseAdd(value.Key(), value)
            Return MyBase.Count - 1

        Else
            If TraceWrapper.DoTrace(Diagnostics.TraceLevel.Error) Then
                Dim trace As New Diagnostics.StackTrace(True)
                Dim frame As Diagnostics.StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("The Key you are attempting to insert already exists in this collection.", Diagnostics.TraceLevel.Error, frame.GetMethod.Name)
            End If
            Throw New ArgumentException("The Key you are attempting to insert already exists in this collection")
        End If
    End Function


    ''' <summary>
    ''' Used internally to determine if the type of Field object being passed is valid
    ''' </summary>
    ''' <param name="value">The System.Object parameter that is being tested for validity</param>
    ''' <returns>Boolean value determining validity of input parameter <i>value</i></returns>
    Private Function ISValidType(ByVal value As System.Object) As Boolean

        If value Is Nothing Then
            If TraceWrapper.DoTrace(Diagnostics.TraceLevel.Error) Then
                Dim trace As New Diagnostics.StackTrace(True)
                Dim frame As Diagnostics.StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("Value is nothing in ISValidType", Diagnostics.TraceLevel.Error, frame.GetMethod.Name)
            End If
            ' ISValidType never returns False. Invalid input always throws, so callers' If
            ' branches only guard the valid path.
            Throw New ArgumentNullException("value", "Collection does not accept null members")
        End If

        If Not TypeOf value Is Field Then
            If TraceWrapper.DoTrace(Diagnostics.TraceLevel.Error) Then
                Dim trace As New Diagnostics.StackTrace(True)
                Dim frame As Diagnostics.StackFrame = trace.GetFrame(0)
                TraceWrapper.TracePrintCom("Type is not field in ISValidType", Diagnostics.TraceLevel.Error, frame.GetMethod.Name)
            End If
            Throw New ArgumentException("Collection member must be of type Field", "value")
        End If

        Return True
    End Function

    'Casts the given object to a Field
    Private Function GetStrongType(ByVal value As System.Object) As Field
        ' CType throws InvalidCastException for a non-Field object. Callers run ISValidType first.
        Return CType(value, Field)
    End Function

    Dim _intNewIndex As Integer
    ''' <summary>
    ''' This value is the index count of the last addition to the current collection
    ''' </summary>
    ''' <returns>total number of the index in the current collection for the last addition.</returns>
    Public ReadOnly Property NewIndex() As Integer
        Get
            Return _intNewIndex

        End Get
    End Property

    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return MyBase.Count
        End Get
    End Property

End Class
