Imports EFAST
Imports Outcome = EFAST.EFASTPrint2006.ePrintJobOutcome

' Prints a small Form 5500 filing with one schedule, saves its images and creates its ELF in the
' folder named on the command line.
Module Example
    Sub Main(ByVal args() As String)
        ' The separator is appended so the path ends in one; args(0) must be present, or indexing
        ' the array throws.
        Dim folder As String = IO.Path.GetFullPath(args(0)) & IO.Path.DirectorySeparatorChar
        ' The event starts unset, so Main blocks at WaitOne until the handler signals a final
        ' outcome.
        Dim lastOutcome As New Threading.ManualResetEvent(False)
        Dim filing As New EFASTPrint2006
        ' The handler is attached before the job is queued, so early outcomes are also printed.
        AddHandler filing.EFASTProcessJobOutcome,
            Sub(number, name, comments, time, result, printFolder, printer)
                Console.WriteLine("{0} {1} {2}", number, result, comments)
                ' Only these three outcomes release the wait; every other outcome is just written
                ' out, and if none of the three arrives, Main waits forever.
                If result = Outcome.FilingProcessed OrElse result = Outcome.UnableToProcessFiling OrElse result = Outcome.UnableToPrintFiling Then lastOutcome.Set()
            End Sub
        filing.FilingName = "EXAMPLE"
        filing.ThePrintJobName = "EXAMPLE"
        filing.ThePrintJobNumber = 1
        filing.EIN = "123456789"
        filing.EFIN = "654321"
        filing.ELFCreateLocation = folder
        filing.ImageLocation = folder
        Dim page As Page = filing.Pages.AddItem(Pages.FormTypes.Form5500, 1, filing.TheEFAST_DS)
        page.Fields(filing.TheEFAST_DS)("PLAN-YEAR-BEGIN-DATE").Value = "20060101"
        page.Fields(filing.TheEFAST_DS)("PLAN-YEAR-END-DATE").Value = "20061231"
        page.Fields(filing.TheEFAST_DS)("SPONS-DFE-NAME").Value = "Example Plan"
        page = filing.Pages.AddItem(Pages.FormTypes.ScheduleA, 1, filing.TheEFAST_DS)
        page.Fields(filing.TheEFAST_DS)("INS-CARRIER-NAME").Value = "Example Insurance"
        filing.ThePrintJobType = EFASTPrint2006.ePrintJobType.PrintWithOptions
        filing.ThePrintWithOptionsJobTypePrintImages = True
        filing.ThePrintWithOptionsJobTypeSaveImages = True
        filing.TheELFOption = EFASTPrint2006.eELF.CreateELF

        Dim spooler As New PrintSpooler
        ' The spooler thread is started before the job is added.
        spooler.StartTheThread()
        PrintSpooler.AddPrintJobToSpooler(filing, False)
        lastOutcome.WaitOne()
        ' Main sets this flag and then joins the thread, so it returns only after that thread
        ' ends.
        spooler.TerminateThePrintSpooler = True
        spooler.TheThread.Join()
    End Sub
End Module
