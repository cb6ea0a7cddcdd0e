' Wraps one queued print request around its print object so the spooler can carry it. Job number,
' name and pages are read live from the print object, while the compression choice and the cancel
' flag are held here. The spooler's cancel routine sets the flag while the job waits in the queue,
' and the worker skips a flagged job when it dequeues it.
Option Strict On

<ComClass(PrintJob.ClassId, "546B400E-2006-4bc5-8793-AA5262513AE2", _
    "78F0CC82-2006-4fde-BF90-996035B198D4")> _
Public NotInheritable Class PrintJob
    ''' <summary>
    ''' ComClass takes ClassId by name but repeats the interface and events GUIDs as literals, so
    ''' changing these constants alone does not change the registered identity; keep both in step.
    ''' </summary>
    Public Const ClassId As String = "B95B35E3-2006-4687-B7D2-96837751F979"
    Public Const InterfaceId As String = "546B400E-2006-4bc5-8793-AA5262513AE2"
    Public Const EventsId As String = "78F0CC82-2006-4fde-BF90-996035B198D4"

    Private myEFASTPrint2006 As EFASTPrint2006
    Private myCompressImage As Boolean
    Private myIsCancelled As Boolean

    ''' <summary>
    ''' COM creation needs a public parameterless constructor. An instance made here has no print
    ''' object, so the properties that read through it raise NullReferenceException until
    ''' TheEFASTPrint2006 is set.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal anEFASTPrint2006 As EFASTPrint2006, ByVal CompressImage As Boolean)
        Try
            If anEFASTPrint2006 Is Nothing Then
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("anEFASTPrint2006 is nothing.", TraceLevel.Error, sf.GetMethod.Name)
                End If
            End If
            ' These checks only trace, so a print object without Pages still yields a job.
            If anEFASTPrint2006.Pages Is Nothing Then
                If TraceWrapper.DoTrace(TraceLevel.Error) Then
                    Dim st As New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    TraceWrapper.TracePrintCom("anEFASTPrint2006.Pages is nothing.", TraceLevel.Error, sf.GetMethod.Name)
                End If
            End If

            myCompressImage = CompressImage
            myEFASTPrint2006 = anEFASTPrint2006
            myIsCancelled = False
        Catch ex As Exception
            ' Without a print object there is no job to queue.
            Throw
        End Try
    End Sub

    Public Property TheIsCancelled() As Boolean
        Get
            Return myIsCancelled
        End Get
        Set(ByVal Value As Boolean)
            myIsCancelled = Value
        End Set
    End Property

    Public ReadOnly Property TheJobNumber() As Integer
        Get
            Return myEFASTPrint2006.ThePrintJobNumber
        End Get
    End Property

    Public ReadOnly Property TheCompressImage() As Boolean
        Get
            Return myCompressImage
        End Get
    End Property

    Public ReadOnly Property TheName() As String
        Get
            Return myEFASTPrint2006.ThePrintJobName
        End Get
    End Property

    Public Property TheEFASTPrint2006() As EFASTPrint2006
        Get
            Return myEFASTPrint2006
        End Get
        Set(ByVal Value As EFASTPrint2006)
            myEFASTPrint2006 = Value
        End Set
    End Property

    Public ReadOnly Property ThePages() As Pages
        Get
            Return myEFASTPrint2006.Pages
        End Get
    End Property
End Class
