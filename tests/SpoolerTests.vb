Imports EFAST
Imports Xunit
Imports Outcome = EFAST.EFASTPrint2006.ePrintJobOutcome

Public Class SpoolerTests
    ''' <summary>
    ''' The tests then look for "JOB" &amp; number &amp; ".FIL" in the filing's folder; for example,
    ''' number 11 gives JOB11.FIL.
    ''' </summary>
    Private Shared Function Job(ByVal number As Integer, ByVal type As EFASTPrint2006.ePrintJobType) As Filing
        Dim f As Filing = Filing.Sample("JOB" & number)
        f.Job.ThePrintJobNumber = number
        f.Job.ThePrintJobType = type
        Return f
    End Function

    <Fact>
    Public Sub EachJobTypeReachesItsPath()
        ' Covers four job types. The ELF job is queued directly so its return value can be
        ' checked, and the other three go through Spool.
        Dim elf As Filing = Job(11, EFASTPrint2006.ePrintJobType.CreateElfJobType)
        ' New Filing is used here instead of Sample, so this filing has no pages, which is why it
        ' is expected to end with ZeroPageCountInPrintJob.
        Dim printOnly As New Filing("JOB12")
        printOnly.Job.ThePrintJobNumber = 12
        printOnly.Job.ThePrintJobType = EFASTPrint2006.ePrintJobType.PrintOnly
        Dim withOptions As Filing = Job(13, EFASTPrint2006.ePrintJobType.PrintWithOptions)
        Dim invalid As Filing = Job(14, EFASTPrint2006.ePrintJobType.InValidPrintJobType)
        ' AddPrintJobToSpooler is expected to return the number of the job it queued.
        Assert.Equal(11, PrintSpooler.AddPrintJobToSpooler(elf.Job, False))
        Spool(False, printOnly, withOptions, invalid)
        ' This job was queued without Spool, so the test polls until it reports completion.
        Assert.True(WaitFor(Function() elf.Job.TheIsPrintJobComplete))
        ' Each outcome list begins with InEFASTQueue, followed by the result of the run.
        Assert.Equal({Outcome.InEFASTQueue, Outcome.ELFFilingSaved}, elf.Outcomes.ToArray)
        Assert.True(IO.File.Exists(elf.Folder & "JOB11.FIL"))
        Assert.Equal({Outcome.InEFASTQueue, Outcome.ZeroPageCountInPrintJob}, printOnly.Outcomes.ToArray)
        Assert.Equal({Outcome.InEFASTQueue, Outcome.UnableToPrintFiling}, withOptions.Outcomes.ToArray)
        ' The second comment is the one checked, alongside the second outcome.
        Assert.Equal("Unknown create elf option type.", withOptions.Comments(1))
        Assert.Equal({Outcome.InEFASTQueue, Outcome.UnableToPrintFiling}, invalid.Outcomes.ToArray)
        Assert.Equal("Invalid print job type", invalid.Comments(1))
    End Sub

    <Fact>
    Public Sub ACancelledJobIsNotRun()
        Dim cancelled As Filing = Job(21, EFASTPrint2006.ePrintJobType.CreateElfJobType)
        PrintSpooler.AddPrintJobToSpooler(cancelled.Job, False)
        ' Only numbers actually cancelled are returned. Job 99 was never queued, so the result is
        ' just {21}.
        Assert.Equal({21}, PrintSpooler.CancelPrintJobs({21, 99}))
        ' Job 21's outcomes are checked only after a later job has been spooled.
        Spool(False, Job(22, EFASTPrint2006.ePrintJobType.CreateElfJobType))
        Assert.Equal({Outcome.InEFASTQueue, Outcome.PrintJobCancelled}, cancelled.Outcomes.ToArray)
        Assert.False(IO.File.Exists(cancelled.Folder & "JOB21.FIL"))
    End Sub

    <Fact>
    Public Sub FieldDataThatFailsValidationRunsNothing()
        Dim invalid As Filing = Job(31, EFASTPrint2006.ePrintJobType.CreateElfJobType)
        ' "12-345" is not numeric, so SPONS-EIN fails validation, and the asserts expect
        ' NumericValueExpectedForField and no .FIL file.
        invalid.Job.Pages(0).Fields(invalid.Job.TheEFAST_DS)("SPONS-EIN").Value = "12-345"
        Spool(False, invalid)
        Assert.Equal({Outcome.InEFASTQueue, Outcome.NumericValueExpectedForField}, invalid.Outcomes.ToArray)
        Assert.False(IO.File.Exists(invalid.Folder & "JOB31.FIL"))
    End Sub

    <Fact>
    Public Sub APageAddedAfterValidationIsValidatedOnTheNextRun()
        Dim f As Filing = Job(32, EFASTPrint2006.ePrintJobType.CreateElfJobType)
        Spool(False, f)
        ' The new Schedule A page has a non-numeric NAIC code. The first successful run must not
        ' let the later page skip validation, so each Spool adds its own InEFASTQueue and result,
        ' four outcomes in all.
        f.AddPage(Pages.FormTypes.ScheduleA, 1, "INS-CARRIER-NAIC-CODE", "1A")
        Spool(False, f)
        Assert.Equal({Outcome.InEFASTQueue, Outcome.ELFFilingSaved, Outcome.InEFASTQueue, Outcome.NumericValueExpectedForField}, f.Outcomes.ToArray)
    End Sub

    <Fact>
    Public Sub AJobWithoutAPrintObjectIsNotQueued()
        ' A job of Nothing throws, and the next job checks that the spooler still completes
        ' normally after that.
        Assert.Throws(Of NullReferenceException)(Function() PrintSpooler.AddPrintJobToSpooler(Nothing, False))
        Dim after As Filing = Job(51, EFASTPrint2006.ePrintJobType.CreateElfJobType)
        Spool(False, after)
        Assert.Equal({Outcome.InEFASTQueue, Outcome.ELFFilingSaved}, after.Outcomes.ToArray)
    End Sub

    <Fact>
    Public Sub OutcomesWaitForTheCallersStatusUpdate()
        Dim answered As Filing = Job(41, EFASTPrint2006.ePrintJobType.CreateElfJobType)
        Dim unanswered As Filing = Job(42, EFASTPrint2006.ePrintJobType.CreateElfJobType)
        ' Only the answered job's handler sets TheStatusIsUpdated, so only that job is answered.
        AddHandler answered.Job.EFASTProcessJobOutcome, Sub() answered.Job.TheStatusIsUpdated = True
        ' These settings are shared, so the Finally block resets them to keep other tests from
        ' waiting.
        EFASTPrint2006.TheWaitForStatusUpdateIndicator = True
        EFASTPrint2006.TheWaitForStatusUpdateTimeOutInterval = 1000
        Try
            answered.Job.ThePrintJobIsReleased = True
            unanswered.Job.ThePrintJobIsReleased = True
            Dim watch As Stopwatch = Stopwatch.StartNew
            Spool(False, answered)
            ' The handler answers at once, so this job must finish within 900 ms.
            Assert.InRange(watch.ElapsedMilliseconds, 0, 900)
            watch.Restart()
            Spool(False, unanswered)
            ' With a 1000 ms interval, the lower bound of 2000 ms expects more than one interval
            ' of waiting. The 10000 ms upper bound fails the test if the wait never ends.
            Assert.InRange(watch.ElapsedMilliseconds, 2000, 10000)
        Finally
            EFASTPrint2006.TheWaitForStatusUpdateIndicator = False
            EFASTPrint2006.TheWaitForStatusUpdateTimeOutInterval = 0
        End Try
    End Sub
End Class
