Imports System.Threading
''' <summary>
''' Subclasses supply DoTheThreadWork. The thread is created in the constructor but runs only once
''' StartTheThread is called, and a Thread can be started only once.
''' </summary>
Public MustInherit Class ThreadWrapperClass

    ' let's begin by creating a new thread based on the System.Threading.Thread object
    Public ReadOnly TheThread As Thread

    Dim myIAmDone As Boolean

    Protected MustOverride Sub DoTheThreadWork()

    ' let's set up a queue to get the jobs to the main thread queue of http request to the ActiveX
    Protected Shared myPrintJobQueue As Queue = New Queue(100, 1.5)

    Protected Sub New()
        TheThread = New Thread(AddressOf RunThread)
    End Sub

    ''' <summary>
    ''' Becomes True only after DoTheThreadWork returns normally. If the work throws, the flag stays
    ''' False.
    ''' </summary>
    Public ReadOnly Property TheIAmDone() As Boolean
        Get
            Return myIAmDone
        End Get
    End Property

    Private Sub RunThread()
        myIAmDone = False
        DoTheThreadWork()
        ' set that flag when the time comes
        myIAmDone = True
    End Sub

    Public Overridable Sub StartTheThread()
        ' start it once here since the class is just instantiated there
        ' also start all the threads here based on the number of objects that have been defined from the inherited class
        TheThread.Start()
    End Sub

End Class
