Imports System.IO
Imports EFAST
Imports Xunit

' Builds filings through the library as a caller does and records what it raises.
Public Class Filing
    ''' <summary>
    ''' Each Filing owns one EFASTPrint2006 job and a new temporary folder where the job writes its
    ''' ELF files and images. It keeps lists of every outcome, comment and message number the job
    ''' raises, in order. Sample fills the job with five pages through AddPage, and tests change
    ''' these before calling CreateELF or spooling. The Waiting module lets tests wait on background
    ''' work: Spool runs jobs through a private PrintSpooler and stops it afterwards, and
    ''' InOwnDomain runs a probe in a separate application domain.
    ''' </summary>
    Public ReadOnly Job As New EFASTPrint2006
    Public ReadOnly Outcomes As New List(Of EFASTPrint2006.ePrintJobOutcome)
    Public ReadOnly Comments As New List(Of String)
    Public ReadOnly Messages As New List(Of Integer)
    ''' <summary>
    ''' The GUID makes each filing's folder unique. The trailing slash is needed because paths are
    ''' built by plain concatenation, such as Folder &amp; "ACME.FIL".
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "efast-" & Guid.NewGuid.ToString("N")) & "/"

    Public Sub New(Optional ByVal name As String = "ACME", Optional ByVal ein As String = "123456789")
        ' Outcomes can arrive on the spooler thread, so both lists are updated under one lock.
        ' This keeps each outcome at the same index as its comment.
        AddHandler Job.EFASTProcessJobOutcome, Sub(n, jobName, text, at, outcome, folderName, printer)
                                                  SyncLock Outcomes
                                                      Outcomes.Add(outcome)
                                                      Comments.Add(text)
                                                  End SyncLock
                                              End Sub
        AddHandler Job.Message, Sub(number, text) Messages.Add(number)
        Directory.CreateDirectory(Folder)
        ' These valid values are what PropertyChecksRaiseMessages expects to remain after it
        ' assigns invalid ones.
        Job.FilingName = name
        Job.ThePrintJobName = name
        Job.EIN = ein
        Job.EFIN = "654321"
        Job.SoftwareDevIDCode = "ABC"
        Job.Pin1 = "1111"
        Job.SignerID1 = "222"
        ' ELF files go into the folder itself and images into its images subfolder, which
        ' ImageTests read back as images/ACME.TIF.
        Job.ELFCreateLocation = Folder
        Job.ImageLocation = Folder & "images"
    End Sub

    ''' <summary>
    ''' values alternate field name and value, so ("A", "1", "B", "2") sets A to 1 and B to 2. An
    ''' odd count makes values(i + 1) throw.
    ''' </summary>
    Public Function AddPage(ByVal form As Pages.FormTypes, ByVal page As Short, ParamArray values() As String) As Page
        ' A page the form does not have comes back as Nothing, and setting any value on it then
        ' fails.
        Dim p As Page = Job.Pages.AddItem(form, page, Job.TheEFAST_DS)
        For i As Integer = 0 To values.Length - 1 Step 2
            p.Fields(Job.TheEFAST_DS)(values(i)).Value = values(i + 1)
        Next
        Return p
    End Function

    ' A Form 5500 of three pages with a Schedule A and a Schedule B.
    Public Shared Function Sample(Optional ByVal name As String = "ACME") As Filing
        Dim f As New Filing(name)
        f.AddPage(Pages.FormTypes.Form5500, 1, "PLAN-YEAR-BEGIN-DATE", "20060101", "PLAN-YEAR-END-DATE", "20061231",
                  "TYPE-PLAN-ENTITY-IND2", "X", "SPONS-DFE-PN", "1", "SPONS-EIN", "123456789", "SPONS-DFE-NAME", "Acme Plan",
                  "SPONS-ADDR1", "1 Main St", "SPONS-ADDR2", "Suite 2", "SPONS-ZIP", "12345", "NET-ASSETS-AMT", "123456")
        f.AddPage(Pages.FormTypes.Form5500, 2, "ACTRL-VALUE-DATE0", "7", "ACTRL-VALUE-DATE1", "4", "ACTRL-VALUE-DATE2", "2006",
                  "PENSION-BENEFIT-YN1", "X", "WLFR-REFUND-IND1", "X", "WLFR-REFUND-IND2", "X")
        f.AddPage(Pages.FormTypes.Form5500, 3, "TOT-PARTCP-CNT", "1234567", "ADMIN-SIGNED-IND", "Y", "PREPARER-CODE", "P")
        f.AddPage(Pages.FormTypes.ScheduleA, 1, "INS-CARRIER-NAIC-CODE", "0", "INS-CARRIER-NAME", "Acme Insurance")
        f.AddPage(Pages.FormTypes.ScheduleB, 1, "SCH-B-FILING-CODE", "123", "ACTRL-INTEREST-RATE", "55")
        Return f
    End Function
End Class

Public Module Waiting
    ' Waits until the condition holds, at most the given seconds.
    Public Function WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 60) As Boolean
        ' The condition is polled every 50 ms against a wall-clock deadline. It returns False once
        ' the deadline passes with the condition still false.
        Dim until As Date = Now.AddSeconds(seconds)
        While Not condition()
            If Now > until Then Return False
            Threading.Thread.Sleep(50)
        End While
        Return True
    End Function

    ' Runs the probe in an application domain of its own, with static state of its own.
    Public Function InOwnDomain(Of TProbe As MarshalByRefObject, TResult)(ByVal run As Func(Of TProbe, TResult)) As TResult
        ' The new domain reuses the current setup so that the probe's assembly loads there.
        ' Unloading it in Finally discards the domain's static state even if run throws.
        Dim domain As AppDomain = AppDomain.CreateDomain(GetType(TProbe).Name, Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Return run(CType(domain.CreateInstanceAndUnwrap(GetType(TProbe).Assembly.FullName, GetType(TProbe).FullName), TProbe))
        Finally
            AppDomain.Unload(domain)
        End Try
    End Function

    ' Runs the jobs through a spooler of its own and stops it once each job's last outcome came.
    Public Sub Spool(ByVal compress As Boolean, ParamArray filings() As Filing)
        Dim spooler As New PrintSpooler
        spooler.StartTheThread()
        Try
            For Each f As Filing In filings
                ' Jobs are queued through the shared AddPrintJobToSpooler, while the thread
                ' started just above does the work.
                PrintSpooler.AddPrintJobToSpooler(f.Job, compress)
            Next
            For Each f As Filing In filings
                ' A job that does not finish within WaitFor's 60 seconds fails the test here, and
                ' the Finally block still stops the spooler.
                Assert.True(WaitFor(Function() f.Job.TheIsPrintJobComplete), "job " & f.Job.ThePrintJobName & " did not end")
            Next
        Finally
            ' The flag asks the thread to stop; Join waits at most 10 seconds and fails the test
            ' if the thread is still running.
            spooler.TerminateThePrintSpooler = True
            Assert.True(spooler.TheThread.Join(10000))
        End Try
    End Sub
End Module
