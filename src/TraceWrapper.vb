Option Explicit On
Option Strict On

' Translates tracing objects to a visible object

Imports System.IO
Imports System.Diagnostics
Imports System.Windows.Forms

''' <summary>
''' Exposed to COM. The GUIDs in the attribute must stay identical to the constants below.
''' </summary>
<ComClass("8714565D-2006-4509-8C20-E642AA223C45", "288E61F6-2006-45ED-B14C-1740EF9BD02B", "BACDAE30-2006-1357-ABDC-8006B7643210")> _
Public NotInheritable Class TraceWrapper

    Public Const ClassId As String = "8714565D-2006-4509-8C20-E642AA223C45"
    Public Const InterfaceId As String = "288E61F6-2006-45ED-B14C-1740EF9BD02B"
    Public Const EventsId As String = "BACDAE30-2006-1357-ABDC-8006B7643210"

    Shared myTextLog As FileStream
    Shared myTextFileListener As TextWriterTraceListener
    Shared myConsoleListener As TextWriterTraceListener = _
        New TextWriterTraceListener(Console.Out)
    Shared myEventLogListener As EventLogTraceListener
    Shared myEventLog As EventLog = New EventLog("2006 EFAST Forms Print Assembly")

    Shared myTextFileListenerTraceSwitch As TraceSwitch = _
        New TraceSwitch("TextFileListener", "Output trace information to a text file")
    Shared myConsoleListenerTraceSwitch As TraceSwitch = _
        New TraceSwitch("ConsoleListener", "Output trace information to the console")
    Shared myEventLogListenerTraceSwitch As TraceSwitch = _
        New TraceSwitch("EventLogListener", "Output trace information to an event log")

    ''' <summary>
    ''' The switches are Shared, so creating any instance turns all tracing Off process-wide,
    ''' including levels set earlier. Listeners already added stay in Trace.Listeners.
    ''' </summary>
    Public Sub New()
        ' by default, there is NO trace output
        Try
            myTextFileListenerTraceSwitch.Level = TraceLevel.Off
            myConsoleListenerTraceSwitch.Level = TraceLevel.Off
            myEventLogListenerTraceSwitch.Level = TraceLevel.Off
        Catch ex As Exception
            'nothing we can do here
        End Try
    End Sub

    Shared Sub New()
        ' by default, there is NO trace output
        Try
            myTextFileListenerTraceSwitch.Level = TraceLevel.Off
            myConsoleListenerTraceSwitch.Level = TraceLevel.Off
            myEventLogListenerTraceSwitch.Level = TraceLevel.Off
        Catch ex As Exception
            'nothing we can do here
        End Try
    End Sub

    ''' <summary>
    ''' Instance wrappers over the Shared properties, because COM clients cannot reach Shared
    ''' members.
    ''' </summary>
    Property TheTextFileListenerTraceLevel_() As Int32
        Get
            Return TheTextFileListenerTraceLevel
        End Get
        Set(ByVal Value As Int32)
            TheTextFileListenerTraceLevel = Value
        End Set
    End Property

    Shared Property TheTextFileListenerTraceLevel() As Int32
        Get
            Return CInt(myTextFileListenerTraceSwitch.Level)
        End Get
        Set(ByVal Value As Int32)
            ' Clamped to 0..4, the range of TraceLevel from Off to Verbose.
            If Value < 0 Then
                Value = 0
            End If
            If Value > 4 Then
                Value = 4
            End If
            myTextFileListenerTraceSwitch.Level = CType(Value, TraceLevel)
            Dim currentTime As String = Now.ToString
            ' Every set above 0 closes the previous file and listener, then opens a new file.
            ' Separators in the time text are replaced with underscores so it can form part of the
            ' file name.
            If Value > 0 Then
                If myTextFileListener IsNot Nothing Then
                    Trace.Listeners.Remove(myTextFileListener)
                    myTextFileListener.Close()
                End If
                currentTime = currentTime.Replace(":"c, "_"c)
                currentTime = currentTime.Replace(","c, "_"c)
                currentTime = currentTime.Replace(" "c, "_"c)
                currentTime = currentTime.Replace("/"c, "_"c)
                currentTime = currentTime.Replace("\"c, "_"c)
                myTextLog = _
                    New FileStream(AppDomain.CurrentDomain.BaseDirectory & "\Trace" & currentTime & _
                    ".txt", FileMode.OpenOrCreate)
                myTextFileListener = New TextWriterTraceListener(myTextLog)
                Trace.Listeners.Add(myTextFileListener)
            End If
        End Set
    End Property

    Property TheConsoleListenerTraceLevel_() As Int32
        Get
            Return TheConsoleListenerTraceLevel
        End Get
        Set(ByVal Value As Int32)
            TheConsoleListenerTraceLevel = Value
        End Set
    End Property

    Shared Property TheConsoleListenerTraceLevel() As Int32
        Get
            Return CInt(myConsoleListenerTraceSwitch.Level)
        End Get
        Set(ByVal Value As Int32)
            If Value < 0 Then
                Value = 0
            End If
            If Value > 4 Then
                Value = 4
            End If
            myConsoleListenerTraceSwitch.Level = CType(Value, TraceLevel)
            If Value > 0 Then
                ' The console listener is added once, however often the level is set.
                If Not Trace.Listeners.Contains(myConsoleListener) Then Trace.Listeners.Add(myConsoleListener)
            End If
        End Set
    End Property

    Property TheEventLogListenerTraceLevel_() As Int32
        Get
            Return TheEventLogListenerTraceLevel
        End Get
        Set(ByVal Value As Int32)
            TheEventLogListenerTraceLevel = Value
        End Set
    End Property

    Shared Property TheEventLogListenerTraceLevel() As Int32
        Get
            Return CInt(myEventLogListenerTraceSwitch.Level)
        End Get
        Set(ByVal Value As Int32)
            If Value < 0 Then
                Value = 0
            End If
            If Value > 4 Then
                Value = 4
            End If
            myEventLogListenerTraceSwitch.Level = CType(Value, TraceLevel)
            If Value > 0 Then
                ' The Source is assigned only when this level goes above 0. Until then,
                ' myEventLogListener is Nothing.
                myEventLog.Source = "Trace Output EFAST Forms Print Assembly 2006"
                myEventLogListener = New EventLogTraceListener(myEventLog)
                Trace.Listeners.Add(myEventLogListener)
            End If
        End Set
    End Property

    Private Shared Sub SetIndentLevel( _
        ByVal traceLevel As TraceLevel, _
        ByVal doIndent As Boolean)
        If traceLevel = TraceLevel.Off Then
            ' if "off" specified in the trace call, we are already done
            Return
        End If
        ' Indents one step of 6 spaces per level above Error. Error gets 0 steps, Warning 1, Info
        ' 2 and Verbose 3. Calling it with doIndent False and the same level undoes exactly that.
        System.Diagnostics.Trace.IndentSize = 6
        Dim i As Int32
        For i = 2 To CInt(traceLevel)
            If doIndent Then
                System.Diagnostics.Trace.Indent()
            Else
                System.Diagnostics.Trace.Unindent()
            End If
        Next
    End Sub

    ' check the value of the global traceLevel to determine if we need to actually print out
    ' our trace statements during runtime
    Friend Shared Function DoTrace( _
        ByVal aLevel As TraceLevel) _
        As Boolean
        ' True when any of the three switches admits this level. Callers check it before building
        ' a StackTrace, to avoid that cost.
        If aLevel = TraceLevel.Off Then
            Return False
        End If
        If aLevel <= myConsoleListenerTraceSwitch.Level Then
            Return True
        End If
        If aLevel <= myEventLogListenerTraceSwitch.Level Then
            Return True
        End If
        If aLevel <= myTextFileListenerTraceSwitch.Level Then
            Return True
        End If
        Return False
    End Function

    Friend Shared Sub TracePrintCom( _
        ByVal traceLine As String, _
        ByVal traceLevel As TraceLevel, ByVal aMethod As String)
        ' Empty or null text becomes "Unavailable". Line breaks are flattened so that each entry
        ' stays on one output line.
        If traceLine Is Nothing OrElse traceLine.Length = 0 Then
            traceLine = "Unavailable"
        End If

        traceLine = traceLine.Replace(ControlChars.CrLf, " ")
        traceLine = traceLine.Replace(ControlChars.Cr, " ")
        traceLine = traceLine.Replace(ControlChars.Lf, " ")

        'adjust the indentation level so that "TraceLevel.Info" prints values
        'indented relative to "TraceLevel.Error".  This makes it easier to differentiate
        'which trace statements are in the scope of which error status
        SetIndentLevel(traceLevel, True)

        ' Output format is "time, method, message".
        Dim outputLine As String = Now.ToString & ", " & aMethod & ", " & traceLine

        ' we send our trace data to the text-file trace listener if that is ON
        ' this listener is used by both non-debug (retail) and debug builds
        Try
            'if the user wants to see the listener, show it
            If myTextFileListenerTraceSwitch.Level > TraceLevel.Off Then
                If traceLevel <= myTextFileListenerTraceSwitch.Level Then
                    myTextFileListener.WriteLine(outputLine)
                    myTextFileListener.Flush()
                End If
            End If
        Catch exp As Exception
            'If we get an exception here, the error is so severe, we might as
            'well silently swallow it and keep going
        End Try

        ' we send our trace data to the command-line console if that is ON
        Try
            If myConsoleListenerTraceSwitch.Level > TraceLevel.Off Then
                If traceLevel <= myConsoleListenerTraceSwitch.Level Then
                    myConsoleListener.WriteLine(outputLine)
                    myConsoleListener.Flush()
                End If
            End If
        Catch exp As Exception
            'If we get an exception here, the error is so severe, we might as
            'well silently swallow it and keep going
        End Try

        ' we send our trace data to the system Event Log if that is ON
        Try
            If myEventLogListenerTraceSwitch.Level > TraceLevel.Off Then
                If traceLevel <= myEventLogListenerTraceSwitch.Level Then
                    myEventLogListener.WriteLine(outputLine)
                    myEventLogListener.Flush()
                End If
            End If
        Catch exp As Exception
            'Note: Microsoft gave us a horrible error message on the event log.
            'Warn once that THIS source has filled the event log

            Static alreadyDone As Boolean = True

            ' The flag is cleared before the nested TracePrintCom call. If the event log fails
            ' again inside that call, it does not recurse, and the warning is issued only once per
            ' process.
            If alreadyDone Then
                alreadyDone = False
                If DoTrace(TraceLevel.Error) Then
                    'Generate a stack trace showing where the code is being run from
                    Dim st As StackTrace = New StackTrace(True)
                    Dim sf As StackFrame = st.GetFrame(0)
                    'Trace the program information together with the stack info
                    TracePrintCom("Event log trace listener is full.", TraceLevel.Error, sf.GetMethod.Name)
                End If
            End If
        End Try

        'we're done with this trace call. Un-indent the trace level in case
        'we executed a "Trace.Indent()" call above
        SetIndentLevel(traceLevel, False)
    End Sub

End Class
