' Runs a background worker that takes print jobs from a queue shared through ThreadWrapperClass
' and carries each one out according to its job type. Callers enqueue with AddPrintJobToSpooler
' and may mark queued jobs cancelled with CancelPrintJobs; both of these, and the worker's
' dequeue, lock the queue's SyncRoot. Each worker pass dequeues one job, waits for its print
' object to be released, dispatches it through PrintFiling and reports outcomes as status events
' on that print object. Setting TerminateThePrintSpooler ends the loop after the current pass.
' Members ending in an underscore are instance wrappers over shared members, for COM clients.
Option Strict On

<ComClass(PrintSpooler.ClassId, "287E65F6-2006-45ed-B14C-1740FD9BD02A", _
    "BA52AE30-2006-4957-9C66-8006B761600D")> _
Public NotInheritable Class PrintSpooler
    Inherits ThreadWrapperClass

    ''' <summary>
    ''' As in the attribute above, only ClassId is referenced there; the other two GUIDs are
    ''' repeated as literals and must match these constants.
    ''' </summary>
    Public Const ClassId As String = "9914565D-2006-4509-8C20-E951AA223C45"
    Public Const InterfaceId As String = "287E65F6-2006-45ed-B14C-1740FD9BD02A"
    Public Const EventsId As String = "BA52AE30-2006-4957-9C66-8006B761600D"

    Private myPrintSpoolerIsStopped As Boolean = False
    ''' <summary>
    ''' GetAPrintJob sets this, and DoTheThreadWork and PrintFiling read it on the worker thread; it
    ''' keeps the last job after the queue empties.
    ''' </summary>
    Private myActivePrintJob As PrintJob
    ''' <summary>
    ''' Every spooler instance shares this value, which starts as the application's base directory.
    ''' </summary>
    Private Shared myImageResourcePath As String = AppDomain.CurrentDomain.BaseDirectory

    ''' <summary>
    ''' COM clients reach only instance members, so this mirrors the shared path; setting it through
    ''' any instance changes it for all.
    ''' </summary>
    Public Property TheImageResourcePath_() As String
        Get
            Return myImageResourcePath
        End Get
        Set(ByVal value As String)
            myImageResourcePath = value
        End Set
    End Property

    Public Shared Property TheImageResourcePath() As String
        Get
            Return myImageResourcePath
        End Get
        Set(ByVal value As String)
            myImageResourcePath = value
        End Set
    End Property

    ''' <summary>
    ''' Building the PrintJob can throw, and then nothing is queued. The number returned is read
    ''' from the print object after queuing, so it is the same number CancelPrintJobs matches on.
    ''' </summary>
    Public Shared Function AddPrintJobToSpooler(ByVal anEFASTPrint2006 As EFASTPrint2006, ByVal CompressImage As Boolean) As Integer
        Dim pj As New PrintJob(anEFASTPrint2006, CompressImage)
        AddPrintJob(pj)
        Return anEFASTPrint2006.ThePrintJobNumber
    End Function
    Public Function AddPrintJobToSpooler_(ByVal anEFASTPrint2006 As EFASTPrint2006, ByVal CompressImage As Boolean) As Integer
        Return AddPrintJobToSpooler(anEFASTPrint2006, CompressImage)
    End Function

    ''' <summary>
    ''' The worker reads this only at the end of each pass, so a job in progress finishes first;
    ''' jobs still queued stay in the shared queue.
    ''' </summary>
    Public Property TerminateThePrintSpooler() As Boolean
        Get
            Return myPrintSpoolerIsStopped
        End Get
        Set(ByVal Value As Boolean)
            myPrintSpoolerIsStopped = Value
        End Set
    End Property
    '+ + + + + + + + + + + + + + + + + + + + + + + + + + + + + + + + + + + + + + + 
    ' Purpose: Main work un of blocker thread
    '
    ' Inputs: None
    ' Returns: None
    '
    '- - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - 
    Protected Overrides Sub DoTheThreadWork()
        ' Each pass takes at most one job and then sleeps 200 ms, so a backlog of five jobs needs
        ' at least five passes, about one second of sleeping on top of the print work.
        Do
            ' Get a print job.
            If GetAPrintJob() Then
                ' A job flagged by CancelPrintJobs is still dequeued but falls through without
                ' printing, which is how cancelled jobs leave the queue.
                If Not (myActivePrintJob Is Nothing) Then
                    ' print only, print with options or create elf
                    If Not (myActivePrintJob.TheIsCancelled) Then
                        ' wait until the print job is ready to go
                        Do While Not (myActivePrintJob.TheEFASTPrint2006.ThePrintJobIsReleased)
                            ' The release poll has no timeout and does not look at the stop flag,
                            ' so an unreleased job holds the worker in this loop.
                            System.Threading.Thread.Sleep(10)
                        Loop
                        If TraceWrapper.DoTrace(TraceLevel.Info) Then
                            Dim st As New StackTrace(True)
                            Dim sf As StackFrame = st.GetFrame(0)
                            TraceWrapper.TracePrintCom("Beginning processing print job '" + myActivePrintJob.TheName, TraceLevel.Info, sf.GetMethod.Name)
                        End If

                        ' The result is not checked; a failure raises UnableToPrintFiling for the job.
                        PrintFiling(myActivePrintJob.TheJobNumber, myActivePrintJob.TheName, myActivePrintJob.TheCompressImage)

                        If TraceWrapper.DoTrace(TraceLevel.Info) Then
                            Dim st As New StackTrace(True)
                            Dim sf As StackFrame = st.GetFrame(0)
                            TraceWrapper.TracePrintCom("Finished processing print job '" + myActivePrintJob.TheName, TraceLevel.Info, sf.GetMethod.Name)
                        End If
                    End If
                Else
                    If TraceWrapper.DoTrace(TraceLevel.Error) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Active print job is nothing.", TraceLevel.Error, sf.GetMethod.Name)
                    End If
                End If
            End If

            ' The check follows GetAPrintJob, so a flag set during the sleep below still lets one
            ' more job be taken before the loop ends.
            If myPrintSpoolerIsStopped Then
                Exit Do
            End If
            System.Threading.Thread.Sleep(200)
        Loop

        TheThread.Abort()
    End Sub

    ''' <summary>
    ''' Precondition: myActivePrintJob must already hold the job being run, because the body reads
    ''' most values from its print object rather than from the parameters. True means no exception
    ''' escaped, not that anything printed; failed validation and bad job types also return True.
    ''' The worker ignores the result, so outcomes reach clients only through the status events
    ''' raised here or inside the print object.
    ''' </summary>
    Private Function PrintFiling(ByVal theJobNumber As Integer, ByVal thePrintJobName As String, _
                                    ByVal CompressImage As Boolean) As Boolean
        Try
            ' Data that fails validation ends the job here, with no status event from this method.
            If Not (myActivePrintJob.TheEFASTPrint2006.Pages.ValidateFieldData) Then
                Return True
            End If

            ' For example, a PrintOnly job calls the print object's PrintFiling with False as the
            ' first argument, while PrintWithOptions passes the image, ELF and save options stored
            ' on the print object itself.
            Select Case myActivePrintJob.TheEFASTPrint2006.ThePrintJobType
                Case EFASTPrint2006.ePrintJobType.InValidPrintJobType
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Invalid print job type for print job '" + myActivePrintJob.TheName + "'", TraceLevel.Warning, sf.GetMethod.Name)
                    End If
                    ' Invalid and unrecognised types are not thrown; they are reported as
                    ' UnableToPrintFiling events, and the method still returns True.
                    myActivePrintJob.TheEFASTPrint2006.RaiseProcessStatusEvent(CStr(theJobNumber), thePrintJobName, _
                                                                "Invalid print job type", Now.ToString, EFASTPrint2006.ePrintJobOutcome.UnableToPrintFiling)
                Case EFASTPrint2006.ePrintJobType.PrintOnly
                    If TraceWrapper.DoTrace(TraceLevel.Info) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Print only job type for '" + myActivePrintJob.TheName + "'", TraceLevel.Info, sf.GetMethod.Name)
                    End If
                    myActivePrintJob.TheEFASTPrint2006.PrintFiling(False, theJobNumber, thePrintJobName, CompressImage)
                Case EFASTPrint2006.ePrintJobType.PrintWithOptions
                    If TraceWrapper.DoTrace(TraceLevel.Info) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Print with options job type for '" + myActivePrintJob.TheName + "'", TraceLevel.Info, sf.GetMethod.Name)
                    End If
                    myActivePrintJob.TheEFASTPrint2006.ProcessFiling(myActivePrintJob.TheCompressImage, theJobNumber, thePrintJobName, _
                          myActivePrintJob.TheEFASTPrint2006.ThePrintWithOptionsJobTypePrintImages, myActivePrintJob.TheEFASTPrint2006.TheELFOption, _
                          myActivePrintJob.TheEFASTPrint2006.ThePrintWithOptionsJobTypeSaveImages)
                Case EFASTPrint2006.ePrintJobType.CreateElfJobType
                    If TraceWrapper.DoTrace(TraceLevel.Info) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Create ELF job type for '" + myActivePrintJob.TheName + "'", TraceLevel.Info, sf.GetMethod.Name)
                    End If
                    myActivePrintJob.TheEFASTPrint2006.CreateELF(theJobNumber, myActivePrintJob.TheEFASTPrint2006.TheAppendELF)
                Case Else
                    If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                        Dim st As New StackTrace(True)
                        Dim sf As StackFrame = st.GetFrame(0)
                        TraceWrapper.TracePrintCom("Unknown job type for '" + myActivePrintJob.TheName + "'", TraceLevel.Warning, sf.GetMethod.Name)
                    End If
                    myActivePrintJob.TheEFASTPrint2006.RaiseProcessStatusEvent(CStr(theJobNumber), thePrintJobName, _
                                                                "Unknown print job type", Now.ToString, EFASTPrint2006.ePrintJobOutcome.UnableToPrintFiling)
            End Select

            Return True
        Catch ex As Exception
            ' Any exception from dispatch becomes an UnableToPrintFiling event carrying the
            ' exception message, so the worker loop keeps running.
            If TraceWrapper.DoTrace(TraceLevel.Warning) Then
                Dim st As New StackTrace(True)
                Dim sf As StackFrame = st.GetFrame(0)
                TraceWrapper.TracePrintCom("Error in '" + myActivePrintJob.TheName + "' : " +
                                            ex.Message, TraceLevel.Warning, sf.GetMethod.Name)
            End If
            myActivePrintJob.TheEFASTPrint2006.RaiseProcessStatusEvent(CStr(theJobNumber), thePrintJobName, ex.Message, Now.ToString, EFASTPrint2006.ePrintJobOutcome.UnableToPrintFiling)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A Nothing job is traced and dropped, so this method never puts Nothing in the queue. The
    ''' queued event is raised while the queue lock is held, so the worker cannot dequeue, and
    ''' CancelPrintJobs on other threads waits, until the event handlers return.
    ''' </summary>
    Private Shared Sub AddPrintJob(aPrintJob As PrintJob)
        Dim aFrame As StackFrame, aTrace As StackTrace

        If (aPrintJob Is Nothing) Then
            If TraceWrapper.DoTrace(TraceLevel.Error) Then
                aTrace = New StackTrace(True)
                aFrame = aTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("Print Job object is nothing (null).", TraceLevel.Error, aFrame.GetMethod.Name)
            End If
            Return
        End If
        SyncLock ThreadWrapperClass.myPrintJobQueue.SyncRoot
            ThreadWrapperClass.myPrintJobQueue.Enqueue(aPrintJob)
            aPrintJob.TheEFASTPrint2006.RaisePrintJobInQueueEvent(aPrintJob.TheJobNumber, aPrintJob.TheName)
            If TraceWrapper.DoTrace(TraceLevel.Info) Then
                aTrace = New StackTrace(True)
                aFrame = aTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("Added print job '" + aPrintJob.TheName + "' to job queue.", TraceLevel.Info, aFrame.GetMethod.Name)
            End If
        End SyncLock
    End Sub

    Private Function GetAPrintJob() As Boolean
        Dim aFrame As StackFrame, aTrace As StackTrace

        ' Count and Dequeue sit under one lock, so no other caller can empty the queue between
        ' them.
        SyncLock ThreadWrapperClass.myPrintJobQueue.SyncRoot
            If ThreadWrapperClass.myPrintJobQueue.Count = 0 Then
                ' On False, myActivePrintJob still refers to the previous job, and the caller does
                ' not touch it.
                Return False
            End If

            myActivePrintJob = CType(ThreadWrapperClass.myPrintJobQueue.Dequeue(), PrintJob)
            If TraceWrapper.DoTrace(TraceLevel.Info) Then
                aTrace = New StackTrace(True)
                aFrame = aTrace.GetFrame(0)
                TraceWrapper.TracePrintCom("Retrived print job from queue '" + myActivePrintJob.TheName + "'", TraceLevel.Info, aFrame.GetMethod.Name)
            End If
        End SyncLock

        Return True
    End Function

    ''' <summary>
    ''' Marks matching jobs that are still queued; a job the worker has already dequeued is no
    ''' longer in the queue and cannot be cancelled here. Null or empty input returns Nothing. So
    ''' does input with no match, because the result array is created only on the first match.
    ''' </summary>
    Public Shared Function CancelPrintJobs(ByVal jobNumbersToCancel() As Integer) As Integer()
        If jobNumbersToCancel Is Nothing OrElse jobNumbersToCancel.GetLength(0) = 0 Then
            Return Nothing
        End If

        Dim cancelledJobNumbers() As Integer
        Dim numberCancelled As Integer
        Dim aPrintJob As PrintJob
        Dim aFrame As StackFrame, aTrace As StackTrace

        SyncLock ThreadWrapperClass.myPrintJobQueue.SyncRoot
            ' Exit For leaves only the inner scan, so each requested number cancels at most the
            ' first queued job with that number. Duplicates are kept: for input {5, 7, 5} with
            ' jobs 5 and 9 queued, job 5 is flagged twice and gets two cancel events, and the
            ' result is {5, 5}.
            For Each jobNumber As Integer In jobNumbersToCancel
                For Each aPrintJob In ThreadWrapperClass.myPrintJobQueue
                    If (aPrintJob.TheJobNumber = jobNumber) Then
                        aPrintJob.TheIsCancelled = True
                        ' The array grows by one element per match, so its length always equals
                        ' numberCancelled.
                        ReDim Preserve cancelledJobNumbers(numberCancelled)
                        cancelledJobNumbers(numberCancelled) = jobNumber
                        numberCancelled += 1
                        aPrintJob.TheEFASTPrint2006.RaiseProcessStatusEvent(CStr(jobNumber), aPrintJob.TheName, _
                                "User cancelled", Now.ToString, EFASTPrint2006.ePrintJobOutcome.PrintJobCancelled)
                        Exit For
                    End If
                Next
            Next
        End SyncLock
        If TraceWrapper.DoTrace(TraceLevel.Info) Then
            aTrace = New StackTrace(True)
            aFrame = aTrace.GetFrame(0)
            TraceWrapper.TracePrintCom("Cancelled print jobs", TraceLevel.Info, aFrame.GetMethod.Name)
        End If
        Return cancelledJobNumbers
    End Function
    Public Function CancelPrintJobs_(ByVal jobNumbersToCancel() As Integer) As Integer()
        Return CancelPrintJobs(jobNumbersToCancel)
    End Function
    Public Overrides Sub StartTheThread()
        TheThread.Start()
    End Sub
End Class
