' Holds a name and number pair, exposed to COM as a class with fixed class, interface and events
' identifiers. Both values are set at construction and read through two read-only properties.
Imports System.Diagnostics
<ComClass("D69AF02A-2006-4772-9E49-0E3519C8D92C", "9ED74A82-2006-4032-A582-40F167CD7839", "F45EA4A5-2006-4f44-9EF0-47269D462252")> _
Public NotInheritable Class SpoolerResource


    ''' <summary>
    ''' These constants repeat the identifiers in the ComClass attribute and must stay equal to
    ''' them.
    ''' </summary>
    Public Const ClassId As String = "D69AF02A-2006-4772-9E49-0E3519C8D92C"
    Public Const InterfaceId As String = "9ED74A82-2006-4032-A582-40F167CD7839"
    Public Const EventsId As String = "F45EA4A5-2006-4f44-9EF0-47269D462252"

    Private myNumber As Int32
    Private myName As String

    ''' <summary>
    ''' A null name is traced at Error level but still accepted, so TheName can return Nothing.
    ''' </summary>
    Public Sub New(ByVal aName As String, ByVal aNumber As Int32)
        If aName Is Nothing Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                'Generate a stack trace showing where the code is being run from
                Dim st As StackTrace = New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                'Trace the program information together with the stack info
                TraceWrapper.TracePrintCom("aName is nothing in SpoolerResource.", TraceLevel.Error, sf.GetMethod.Name)
            End If
        End If
        myName = aName
        myNumber = aNumber
    End Sub

    ''' <summary>
    ''' COM creation needs a public parameterless constructor; an instance made this way has no name
    ''' and number 0.
    ''' </summary>
    Public Sub New()
        MyBase.New()

    End Sub

    ReadOnly Property TheNumber() As Int32
        Get
            Return myNumber
        End Get
    End Property

    ReadOnly Property TheName() As String
        Get
            Return myName
        End Get
    End Property

End Class
