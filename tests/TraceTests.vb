Imports System.IO
Imports EFAST
Imports Xunit

Public Class TraceTests
    ' A failed append (no .DOL to read: an error outcome, traced at Warning) that then creates the
    ' .DOL (ELFFilingSaved, traced at Info).
    Friend Shared Function AppendWithoutADol() As Filing
        ' Both ConsoleProbe.Run and the text-file and event-log test use this same failing append.
        Dim f As Filing = Filing.Sample()
        f.Job.CreateELF(1, True)
        Return f
    End Function

    ' Runs in an application domain of its own, so that the console listener writes to the
    ' console this probe captures.
    Public Class ConsoleProbe
        Inherits MarshalByRefObject
        Public Function Run() As String
            Dim console As New StringWriter
            ' The console is redirected into the StringWriter, so everything the console listener
            ' writes during the append is returned by Run.
            System.Console.SetOut(console)
            ' At Warning, the error outcome is written and the ELFFilingSaved line, traced at
            ' Info, is filtered out.
            TraceWrapper.TheConsoleListenerTraceLevel = TraceLevel.Warning
            AppendWithoutADol()
            Return console.ToString
        End Function
    End Class

    <Fact>
    Public Sub TheConsoleGetsTheLinesAtOrAboveItsLevel()
        Dim output As String = InOwnDomain(Function(probe As ConsoleProbe) probe.Run())
        Assert.Contains("ePrintJobOutcome: UnableToReadFileForELFAppend", output)
        Assert.DoesNotContain("ELFFilingSaved", output)
    End Sub

    <Fact>
    Public Sub TheTextFileAndTheEventLogGetTheLinesAtOrAboveTheirLevel()
        ' The variable has the form "local:" followed by a folder. Removing the prefix leaves the
        ' folder where the event log's .log files are searched, and Substring throws if the
        ' variable is unset.
        Dim eventLog As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring("local:".Length)
        ' Counting the trace files first lets the test require exactly one new one.
        Dim before As Integer = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "Trace*.txt").Length
        TraceWrapper.TheTextFileListenerTraceLevel = TraceLevel.Warning
        TraceWrapper.TheEventLogListenerTraceLevel = TraceLevel.Warning
        Try
            AppendWithoutADol()
        Finally
            ' The levels are set back to Off in Finally so that later tests write no trace files
            ' or event log entries.
            TraceWrapper.TheTextFileListenerTraceLevel = TraceLevel.Off
            TraceWrapper.TheEventLogListenerTraceLevel = TraceLevel.Off
        End Try
        Dim traceFiles() As String = Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "Trace*.txt")
        Assert.Equal(before + 1, traceFiles.Length)
        ' Every trace file is read, older ones included, so an ELFFilingSaved line in an earlier
        ' file would also fail DoesNotContain.
        Dim text As String = String.Concat(Array.ConvertAll(traceFiles, Function(name) ReadShared(name)))
        Assert.Contains("ePrintJobOutcome: UnableToReadFileForELFAppend", text)
        Assert.DoesNotContain("ELFFilingSaved", text)
        ' Every .log file in the event log folder and its subfolders is included.
        Dim entries As String = String.Concat(Array.ConvertAll(Directory.GetFiles(eventLog, "*.log", SearchOption.AllDirectories), Function(name) File.ReadAllText(name)))
        Assert.Contains("Source: Trace Output EFAST Forms Print Assembly 2006", entries)
        Assert.Contains("ePrintJobOutcome: UnableToReadFileForELFAppend", entries)
        Assert.DoesNotContain("ELFFilingSaved", entries)
    End Sub

    Private Shared Function ReadShared(ByVal name As String) As String
        ' FileShare.ReadWrite lets the file be read while another stream still has it open for
        ' writing.
        Using reader As New StreamReader(New FileStream(name, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd
        End Using
    End Function

    <Fact>
    Public Sub EnableLoggingWritesErrorOutcomesToTheLog()
        ' The log is kept under this filing's own folder, so EFAST.Log holds only this append's
        ' lines.
        Dim f As New Filing
        f.Job.LogPath = f.Folder & "log"
        f.Job.EnableLogging = True
        f.Job.CreateELF(1, True)
        Dim log As String = File.ReadAllText(f.Folder & "log/EFAST.Log")
        Assert.Contains("ePrintJobOutcome: UnableToReadFileForELFAppend", log)
        Assert.DoesNotContain("ELFFilingSaved", log)
    End Sub
End Class
