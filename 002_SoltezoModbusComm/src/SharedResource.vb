' Sets up process-wide folders and a trace log from the executable's configuration, and extends
' SingleTask with abort and stop signalling plus a numeric task state. The shared constructor of
' SharedResource runs once, before any of its shared members is first used. It resolves the
' install folder, makes sure the per-user data folder exists, reads the TraceSwitch, TraceFile and
' ExtendSendTimeout settings, and attaches a file listener. TraceEvent then stamps each message
' with the time of day. SingleTaskEx holds an abort event, a stop event and a state value that
' callers set and read.
Option Explicit On
Option Strict On


Imports System.IO


<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class SharedResource

    '-----------------------------------------------------------------------
    ' Shared variables
    '-----------------------------------------------------------------------
    Friend Shared installPath As String = String.Empty
    Friend Shared applicationDataPath As String = String.Empty
    Private Shared trace As TraceSource = Nothing
    Friend Shared extendSendTimeout As Integer = 0


    '-----------------------------------------------------------------------
    ' Shared constructor
    '-----------------------------------------------------------------------
    Shared Sub New()
        ' set installation path
        Dim asmb As Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly
        ' The trailing backslash lets callers append a file name directly, as the trace file path
        ' below does.
        SharedResource.installPath = System.IO.Path.GetDirectoryName(asmb.Location) & _
                                     "\"

        ' set application data path
        SharedResource.applicationDataPath = Application.LocalUserAppDataPath & "\"
        ' The trace file is created in this folder further down, so the folder has to exist first.
        If Directory.Exists(SharedResource.applicationDataPath) = False Then
            Directory.CreateDirectory(SharedResource.applicationDataPath)
        End If


        ' load application settings for trace library
        Dim config As System.Configuration.Configuration = _
                    System.Configuration.ConfigurationManager.OpenExeConfiguration(asmb.Location)
        Dim folders As System.Configuration.ConfigurationSectionGroup = _
                        config.GetSectionGroup("applicationSettings")
        Dim settings As System.Configuration.ClientSettingsSection = _
                        CType(folders.Sections("My.MySettings"), System.Configuration.ClientSettingsSection)
        ' Each value is the raw text of the setting's XML value node. Any exception in this
        ' constructor leaves the whole class unusable for the rest of the process.
        Dim swValue As String = settings.Settings.Get("TraceSwitch").Value.ValueXml.InnerXml
        Dim fileName As String = settings.Settings.Get("TraceFile").Value.ValueXml.InnerXml

        ' CInt throws unless the setting text is numeric.
        SharedResource.extendSendTimeout = _
            CInt(settings.Settings.Get("ExtendSendTimeout").Value.ValueXml.InnerXml)

        ' create trace source and file for "Soltezo.ModbusComm"
        SharedResource.trace = New System.Diagnostics.TraceSource("Soltezo.ModbusComm")
        ' The switch text must name a SourceLevels member, such as Warning or All, or Enum.Parse
        ' throws.
        SharedResource.trace.Switch.Level = CType([Enum].Parse(GetType(System.Diagnostics.SourceLevels), swValue), SourceLevels)
        ' With the default listener removed, events are written only to the log file.
        SharedResource.trace.Listeners.Remove("Default")
        ' This StreamWriter constructor overwrites any existing file, so each process start begins
        ' a fresh log.
        Dim write As New System.IO.StreamWriter(SharedResource.applicationDataPath & fileName)
        ' AutoFlush pushes every event to disk at once. The synchronized wrapper lets several
        ' threads trace through the one writer.
        write.AutoFlush = True
        Dim synchronizedTextWriter As System.IO.TextWriter = TextWriter.Synchronized(write)
        Dim logFileListener As New System.Diagnostics.TextWriterTraceListener(synchronizedTextWriter, "LogFile")
        SharedResource.trace.Listeners.Add(logFileListener)
    End Sub

    '-----------------------------------------------------------------------
    ' Shared methods
    '-----------------------------------------------------------------------
    Public Shared Sub TraceEvent(ByVal eventType As Diagnostics.TraceEventType, _
                                 ByVal id As Integer, _
                                 ByVal message As String)
        ' The time of day goes in parentheses at the front, with no space before the message text.
        SharedResource.trace.TraceEvent(eventType, id, _
                                        "(" & DateTime.Now.TimeOfDay.ToString & ")" & message)
    End Sub
End Class


' Add "Threading.AutoResetEvent" class
'-----------------------------------------------------------------------
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class SingleTaskEx

    Inherits SingleTask

    '-----------------------------------------------------------------------
    ' Definitions
    '-----------------------------------------------------------------------
    Private mAbortRequestEvent As Threading.AutoResetEvent
    Friend ReadOnly Property AbortRequestEvent() As Threading.AutoResetEvent
        Get
            Return mAbortRequestEvent
        End Get
    End Property

    Private mExtStStopEvent As Threading.ManualResetEvent
    Friend ReadOnly Property ExtStStopEvent() As Threading.ManualResetEvent
        Get
            Return mExtStStopEvent
        End Get
    End Property

    Private mTaskState As UShort
    Friend ReadOnly Property TaskState() As UShort
        Get
            Return mTaskState
        End Get
    End Property

    '-----------------------------------------------------------------------
    ' Instancing
    '-----------------------------------------------------------------------
    Friend Sub New(ByVal name As String)

        MyBase.New(name)

        ' The auto-reset abort event releases one waiter and then clears itself, so each
        ' AbortRequest is used up by a single wait. The manual-reset stop event stays signalled
        ' until something resets it.
        mAbortRequestEvent = New Threading.AutoResetEvent(False)
        mExtStStopEvent = New Threading.ManualResetEvent(False)
        ' The task state starts at zero and changes only through SetTaskState.
        mTaskState = &H0
    End Sub

    '-----------------------------------------------------------------------
    ' Methods
    '-----------------------------------------------------------------------
    Friend Sub AbortRequest()
        mAbortRequestEvent.Set()
    End Sub

    '-----------------------------------------------------------------------
    ' Function: set task state
    '-----------------------------------------------------------------------
    Friend Sub SetTaskState(ByVal newState As UShort)
        ' Any UShort value is stored as is, with no check.
        mTaskState = newState
    End Sub

End Class
