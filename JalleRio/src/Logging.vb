Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Net.Mail
Imports System.Reflection

''' <summary>
''' Central log/event management class.
''' </summary>
''' <remarks>This class has evolved and is currently a hodge-podge of evolved 
''' approaches.  The development here is turned to implementing a call logging 
''' system which was missing from the original design.</remarks>
Public Class Logging
  ''' <summary>
  ''' eSeverity shares these numbers, so severities compare directly against levels. Off (99) is
  ''' above Fatal (90), so nothing passes it.
  ''' </summary>
  Public Enum eLogLevel
    All = 0
    Trace = 10
    Debug = 20
    Info = 40
    Important = 50
    Warning = 70
    [Error] = 80
    Fatal = 90
    Off = 99
  End Enum

  ''' <summary>
  ''' These values mirror eLogLevel so that comparisons such as pSeverity &lt; MasterLoggingLevel
  ''' work numerically.
  ''' </summary>
  Public Enum eSeverity
    NotSet = 0
    Trace = eLogLevel.Trace
    Debug = eLogLevel.Debug
    Info = eLogLevel.Info
    Important = eLogLevel.Important
    Warning = eLogLevel.Warning
    [Error] = eLogLevel.Error
    Fatal = eLogLevel.Fatal
  End Enum

  ''' <summary>
  ''' Level to bypass for immediate logging.
  ''' </summary>
  ''' <remarks>If the values here are increased, check ForEventsImmediate and update
  ''' the method as necessary.</remarks>
  Protected Enum eBypassLoggingLevel
    ''' <summary>
    ''' LogMessage compares with &gt;=, so each higher value includes the sinks of the lower ones.
    ''' All (100) passes every check.
    ''' </summary>
    None = 0
    ForEvents = 10
    ForEventsAndFile = 20
    ForEventsAndFileAndEmail = 30
    All = 100
  End Enum

  ''' <summary>
  ''' Indicates how the log file will be created; this controls the filename.
  ''' </summary>
  ''' <remarks></remarks>
  Public Enum eFileCreationMode
    OneFile = 1
    OneFilePerRun = 2
    OneFilePerDay = 3
  End Enum


#Region "  Class-level elements  "

  ''' <summary>
  ''' Event raised after data was logged (unless cancelled via pArgs).  
  ''' Note that this is raised for each event, which could potentially be a lot!
  ''' </summary>
  ''' <param name="pEventData"></param>
  ''' <remarks></remarks>
  Public Shared Event LogEvent(pEventData As EventData)

  ''' <summary>
  ''' Event raised after data was logged (unless cancelled via pArgs), with the assumption 
  ''' that there are simple display options to choose from; if used, the full pEventData 
  ''' will be passed in a call to FormatEvent.
  ''' Note that this is raised for each event, which could potentially be a lot!
  ''' </summary>
  ''' <param name="pMessage"></param>
  ''' <remarks></remarks>
  Public Shared Event LogMessageEvent(pMessage As String)

  Public Shared AppName As String
  Public Shared AppEnvironment As String

  Protected Shared _logFile As String
  Protected Shared _emailTo As String
  Protected Shared _emailFrom As String
  Protected Shared _smtpServer As String
  Protected Shared _currentLogFilepath As String
  Protected Shared _lockTarget As New Object()
  Protected Shared _started As Boolean

  ''' <summary>
  ''' Minimum level at which to log.  Anything below this level is not logged anywhere.
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared MasterLoggingLevel As eLogLevel

  Public Shared IncludeExtendedData As Boolean
  Public Shared IgnoreAppSettings As Boolean
  ''' <summary>
  ''' Nothing turns off duplicate e-mail suppression.
  ''' </summary>
  Public Shared EmailFloodProtectionBlockPeriod As TimeSpan?
  Public Shared FileArchivePeriod As TimeSpan?
  Public Shared FileCreationMode As eFileCreationMode

  ''' <summary>
  ''' Minimum level at which to log to the file [LogFile].
  ''' </summary>
  ''' <remarks>MasterLoggingLevel takes precedence over this level.</remarks>
  Protected Shared _fileLoggingLevel As eLogLevel?

  ''' <summary>
  ''' Minimum level at which to log to [EmailTo(s)].
  ''' </summary>
  ''' <remarks>MasterLoggingLevel takes precedence over this level.</remarks>
  Protected Shared _emailLoggingLevel As eLogLevel?


  '*****************************************************************
  '*** Helper Methods (May be overridden with custom functionality
  '*****************************************************************  

  ''' <summary>
  ''' Overrideable helper function for gathering data for the log.  Called 
  ''' as the first step prior to logging an event.
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared GatherDataHelper As GatherDataDelegate = AddressOf DefaultGatherData
  Public Delegate Sub GatherDataDelegate(pEventData As EventData)

  ''' <summary>
  ''' Overrideable helper function for gathering details and returning the 
  ''' format to be logged.
  ''' </summary>
  ''' <remarks></remarks>
  Public Shared FormatEventHelper As EventDataFormatterDelegate = AddressOf DefaultFormatter
  Public Delegate Function EventDataFormatterDelegate(pEventData As EventData) As String

  Public Delegate Sub EventDataTransmitterDelegate(pEventData As EventData)

#End Region    ' End of Class-level elements


  ''' <summary>
  ''' Every member is shared, so no instance is ever needed.
  ''' </summary>
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Initialize Logging with all the needed values.
  ''' </summary>
  ''' <param name="pImplicit"></param>
  ''' <remarks>Not calling this method has different affects in different scenarios; for 
  ''' example, it's HIGHLY recommended in Internet web applications.  In traditional .NET 
  ''' Win-apps it's not strictly needed since it reads from the app's config file, but may 
  ''' still fail to identify certain needed elements (??).  ALSO NOTE... because of the 
  ''' requirement for using locks and the slowness when logging to a file or email address 
  ''' in a server application, it is HIGHLY recommended to set your default logging level 
  ''' higher when in a live environment (99).  NEVER run with level of DEBUG or TRACE in a 
  ''' production environment.</remarks>
  Protected Shared Sub InitImpl(pImplicit As Boolean)
    ' The lock plus the _started recheck make init run once, even when several threads trigger
    ' implicit init together.
    SyncLock _lockTarget
      'Exit if we've already inited...
      If _started Then
        ' Implicit init from a log call is silent once started. Only a second explicit call
        ' throws.
        If Not pImplicit Then
          Throw New Exception("JalleRio.Logging: Duplicate call to Init()")
        End If
        Exit Sub
      End If

      If AppName Is Nothing Then
        AppName = AppSettingsHelper.GetString("App.Name", "UntitledApp")
      End If
      If AppEnvironment Is Nothing Then
        AppEnvironment = AppSettingsHelper.GetString("App.Environment", "UnknownEnvironment")
      End If

      If Not IgnoreAppSettings Then
        'Default input value is set to the current value.
        Dim masterLogLevelValue = AppSettingsHelper.GetString("Logging.LogLevel", "")
        'Override in the specific case...
        MasterLoggingLevel = ParseLoggingLevel(masterLogLevelValue, MasterLoggingLevel).Value

        Dim logFile = AppSettingsHelper.GetString("Logging.LogFile", "")
        If Not String.IsNullOrEmpty(logFile) Then
          ' Nothing leaves _fileLoggingLevel to Logging.LogFileLevel or to the fallback below.
          Dim FILE_LOG_DEFAULT_LEVEL As eLogLevel? = Nothing

          EnableFileLogSink(FILE_LOG_DEFAULT_LEVEL, logFile)
        End If

        Dim logFileLevel = AppSettingsHelper.GetString("Logging.LogFileLevel", "")
        If Not String.IsNullOrEmpty(logFileLevel) Then
          'Do NOT pass MasterLoggingLevel as the Default; we'll resolve this LATER if it's not
          'specifically set...
          _fileLoggingLevel = ParseLoggingLevel(logFileLevel, Nothing)
        End If

        Dim logEmailTo = AppSettingsHelper.GetString("Logging.LogEmailTo", "")
        If Not String.IsNullOrEmpty(logEmailTo) Then
          Dim logEmailFrom = AppSettingsHelper.GetString("Logging.LogEmailFrom", "")
          Dim smtpServer = AppSettingsHelper.GetString("Logging.SmtpServer", "")

          Dim EMAIL_LOG_DEFAULT_LEVEL As eLogLevel? = Nothing
          EnableEmailLogSink(EMAIL_LOG_DEFAULT_LEVEL, logEmailTo, logEmailFrom, smtpServer)
        End If

        Dim logEmailLevel = AppSettingsHelper.GetString("Logging.LogEmailLevel", "")
        If Not String.IsNullOrEmpty(logEmailLevel) Then
          'Do NOT pass (Enable.Email)LogMasterLoggingLevel as the Default; we'll resolve this 
          'LATER if it's not specifically set...
          _emailLoggingLevel = ParseLoggingLevel(logEmailLevel, _emailLoggingLevel)
        End If
      End If

      'Post-process...
      If Not _fileLoggingLevel.HasValue Then
        ' Only the file level gets this fallback. If the e-mail level stays Nothing, the
        ' comparison in LogMessage yields Nothing, which an If treats as False. E-mail then goes
        ' out only through the bypass path.
        _fileLoggingLevel = MasterLoggingLevel
      End If

      ' This is set last, inside the lock, so a racing caller blocks above until every setting is
      ' in place.
      _started = True
    End SyncLock
  End Sub

  ''' <summary>
  ''' Enables the logging to a file.  It can be called before OR after Init() is called,
  ''' though generally after.
  ''' </summary>
  ''' <param name="pMinLogLevel"></param>
  ''' <param name="pFilePath"></param>
  ''' <remarks></remarks>
  Public Shared Sub EnableFileLogSink(pMinLogLevel As eLogLevel?, pFilePath As String)
    ' Nothing keeps an existing level, so a level from configuration survives a later call.
    If pMinLogLevel.HasValue Then
      _fileLoggingLevel = pMinLogLevel
    End If
    _enableFileSink = True

    _logFile = pFilePath

    ' The check is case-sensitive: "app" becomes "app.log" and "app.txt" becomes "app.txt.log".
    If Not _logFile.EndsWith(".log") Then _logFile &= ".log"
    If Not Path.IsPathRooted(_logFile) Then
      ' Relative paths resolve against the application base directory, not the current directory.
      _logFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, _logFile)
    End If
  End Sub

  ''' <summary>
  ''' Enables the logging to an email distribution.  It can be called before OR after Init() is called,
  ''' though generally after.
  ''' </summary>
  ''' <param name="pMinLogLevel"></param>
  ''' <param name="pToAddress"></param>
  ''' <param name="pFromAddress"></param>
  ''' <remarks></remarks>
  Public Shared Sub EnableEmailLogSink(pMinLogLevel As eLogLevel?, pToAddress As String, pFromAddress As String, Optional pServer As String = Nothing)
    If pMinLogLevel.HasValue Then
      _emailLoggingLevel = pMinLogLevel
    End If
    _enableEmailSink = True

    _emailTo = pToAddress
    ' Only Nothing is replaced. An empty string is kept as given.
    _emailFrom = If(pFromAddress Is Nothing, "error@JalleRio.Logging", pFromAddress)
    ' A blank server makes SendEmail try an MX lookup, then localhost.
    _smtpServer = pServer
  End Sub

  ''' <summary>
  ''' Parse a level string into its eLogLevel enum.
  ''' </summary>
  ''' <param name="pLevelString">Safely handles *any* string captured from any source.</param>
  ''' <param name="pDefault"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Protected Shared Function ParseLoggingLevel(pLevelString As String, pDefault As eLogLevel?) As eLogLevel?
    If String.IsNullOrEmpty(pLevelString) Then
      Return pDefault
    End If

    Dim result As eLogLevel
    ' Enum.TryParse matches names case-sensitively and also accepts any numeric string. "35"
    ' returns the value 35 even though no member has that value. Lower-case names fall through to
    ' the prefix checks below.
    If [Enum].TryParse(pLevelString, result) Then
      Return result
    End If

    'Lazy hard-coded parsing...
    pLevelString = pLevelString.ToUpper()
    ' Prefix order matters. "IN" and "IM" split Info from Important, and a bare "I" matches
    ' nothing and returns pDefault.
    If pLevelString.StartsWith("A") Then
      Return eLogLevel.All
    End If
    If pLevelString.StartsWith("T") Then
      Return eLogLevel.Trace
    End If
    If pLevelString.StartsWith("D") Then
      Return eLogLevel.Debug
    End If
    If pLevelString.StartsWith("IN") Then
      Return eLogLevel.Info
    End If
    If pLevelString.StartsWith("IM") Then
      Return eLogLevel.Important
    End If
    If pLevelString.StartsWith("W") Then
      Return eLogLevel.Warning
    End If
    If pLevelString.StartsWith("E") Then
      Return eLogLevel.Error
    End If
    If pLevelString.StartsWith("F") Then
      Return eLogLevel.Fatal
    End If
    If pLevelString.StartsWith("O") Then
      Return eLogLevel.Off
    End If

    ' Any value starting with "V" maps to Debug.
    If pLevelString.StartsWith("V") Then
      Return eLogLevel.Debug
    End If

    ' Unrecognised text returns pDefault, which may be Nothing.
    Return pDefault
  End Function

  Protected Shared Sub LogMessage(pEventData As EventData,
                           Optional pBypassLoggingLevel As eBypassLoggingLevel = eBypassLoggingLevel.None,
                           Optional pGatherExtendedData As Boolean? = Nothing)
    If Not _started Then
      InitImpl(True)
    End If

    'As a general rule, when we don't want to log anything, we should make sure
    '(1)is created and (2)gets its immediate data stack from a single place.  Otherwise,
    'the StackTrace, for example, would need to be attempted when _pEventData.Severity is << the current logging level...
    If (pEventData.Severity < MasterLoggingLevel AndAlso pBypassLoggingLevel = eBypassLoggingLevel.None) Then
      Exit Sub
    End If

    'All error logging will automatically include extended data; this may occur again
    'in the called method anyway...
    If (pEventData.Severity >= eSeverity.Error) Then
      ' Error and Fatal force extended data even when the caller passed False.
      pGatherExtendedData = True
    End If

    '****************************************************************************************
    'Gather the initial base event data; the data fields populated should always be tested 
    'for existence prior to inclusion in the log message.
    If (GatherDataHelper IsNot Nothing) Then
      ' The helper runs before GatherExtendedData, which fills only empty fields. Anything the
      ' helper sets is therefore kept.
      GatherDataHelper.Invoke(pEventData)
    End If

    '****************************************************************************************
    'If we get past here, we're going to log something!

    '****************************************************************************************
    'Add additional details...
    If (pGatherExtendedData = True) Then
      ' Nothing = True yields Nothing, which is not True, so an unset flag falls through to the
      ' ElseIf.
      GatherExtendedData(pEventData)
    ElseIf (pGatherExtendedData Is Nothing AndAlso IncludeExtendedData) Then
      GatherExtendedData(pEventData)
      ' On this path, source and user are kept but the stack trace is dropped. That includes one
      ' set by the caller or the helper, so only forced entries carry a trace.
      pEventData.StackTrace = Nothing
    End If

    '****************************************************************************************

    'Raise event for those who need to track it...
    RaiseEvent LogEvent(pEventData)
    ' LogMessageEventEvent is the hidden backing field of LogMessageEvent. Checking it skips
    ' formatting when nobody listens.
    If LogMessageEventEvent IsNot Nothing Then
      'We should always assume a format event has happened here; any different is messy...
      Dim msg = If(FormatEventHelper Is Nothing, pEventData.Message, FormatEventHelper.Invoke(pEventData))

      RaiseEvent LogMessageEvent(msg)
    End If

    If _enableFileSink Then
      ' Bypass ForEventsAndFile (20) and above writes regardless of the file level. Bypass
      ' ForEvents (10) only raises events.
      If (pEventData.Severity >= _fileLoggingLevel) OrElse
         (pBypassLoggingLevel >= eBypassLoggingLevel.ForEventsAndFile) Then
        ' This shares the lock with init. After one second the entry is dropped from the file and
        ' only a debug line remains.
        If Monitor.TryEnter(_lockTarget, 1000) Then
          Try
            ' GetLogFilePath is called under the lock because it changes _currentLogFilepath and
            ' may delete files. The file is opened in append mode and closed for each entry.
            Using fout = New StreamWriter(GetLogFilePath(), True)
              fout.WriteLine(If(FormatEventHelper Is Nothing, pEventData.Message, FormatEventHelper.Invoke(pEventData)))
            End Using
          Catch
          Finally
            Monitor.Exit(_lockTarget)
          End Try
        Else
          Debug.WriteLine("JalleRio.Logging.LogMessage: Timeout acquiring lock")
        End If
      End If
    End If

    If _enableEmailSink Then
      If (pEventData.Severity >= _emailLoggingLevel) OrElse
         (pBypassLoggingLevel >= eBypassLoggingLevel.ForEventsAndFileAndEmail) Then
        ' BeginInvoke runs the send on a pool thread, so SMTP work does not hold up the caller.
        _emailTransmitter.BeginInvoke(pEventData, Nothing, Nothing)
      End If
    End If
  End Sub


  Protected Shared _enableFileSink As Boolean
  Protected Shared _enableEmailSink As Boolean
  Protected Shared _emailTransmitter As EventDataTransmitterDelegate = AddressOf SendEmail

  Public Shared Sub LogMessage(pMessage As String,
                        pSeverity As eSeverity,
                        Optional pCategory As String = Nothing)
    If Not _started Then InitImpl(True)

    'As a general rule, when we don't want to log anything, we should make sure
    '(1)is created and (2)gets its immediate data stack from a single place.  Otherwise,
    'the StackTrace, for example, would need to be attempted when _pEventData.Severity is << the current logging level...
    If pSeverity < MasterLoggingLevel Then
      Exit Sub
    End If

    Dim eventData As New EventData
    eventData.Message = pMessage
    eventData.Severity = pSeverity
    eventData.Category = pCategory

    'Let LogMessage() test for needed extended tests...
    LogMessage(eventData)
  End Sub


  ''' <summary>
  ''' Bypass ForEventsAndFile ignores the master and file levels, but e-mail still needs severity at
  ''' or above the e-mail level.
  ''' </summary>
  Public Shared Sub LogUnconditional(pMessage As String,
                                     Optional pSeverity As eSeverity = eSeverity.Important,
                                     Optional pCategory As String = Nothing)
    Dim eventData As New EventData
    eventData.Message = pMessage
    eventData.Severity = pSeverity
    eventData.Category = pCategory

    'If pGatherExtendedData is Nothing, then it'll be HANDLED based on whether 
    'Logging.IncludeExtendedData was set True.
    LogMessage(eventData, eBypassLoggingLevel.ForEventsAndFile)
  End Sub


  ''' <summary>
  ''' Bypass All passes every threshold, so events, file and e-mail all fire.
  ''' </summary>
  Public Shared Sub LogUnconditionalEmail(pMessage As String,
                                          Optional pSeverity As eSeverity = eSeverity.Important,
                                          Optional pCategory As String = Nothing)
    Dim eventData As New EventData
    eventData.Message = pMessage
    eventData.Severity = pSeverity
    eventData.Category = pCategory

    'If pGatherExtendedData is Nothing, then it'll be HANDLED based on whether 
    'Logging.IncludeExtendedData was set True.
    LogMessage(eventData, eBypassLoggingLevel.All)
  End Sub


  Public Shared Sub LogError(pMessage As String,
                             Optional pCategory As String = Nothing)
    If Not _started Then
      InitImpl(True)
    End If

    'All error logging will automatically include extended data; this may occur again
    'in the called method anyway...
    If (eSeverity.Error < MasterLoggingLevel) Then
      Exit Sub
    End If

    Dim eventData As New EventData
    eventData.Message = pMessage
    eventData.Severity = eSeverity.Error
    eventData.Category = pCategory

    LogMessage(eventData, , True)
  End Sub


  Public Shared Sub LogError(pEx As Exception,
                             Optional pAddlMessage As String = Nothing,
                             Optional pCategory As String = Nothing)
    If Not _started Then
      InitImpl(True)
    End If

    'All error logging will automatically include extended data; this may occur again
    'in the called method anyway...
    If (eSeverity.Error < MasterLoggingLevel) Then
      Exit Sub
    End If

    Dim eventData As New EventData

    'Get inner-most Exception, but backup the chain of message
    Dim msg = pEx.Message
    Dim ex2 = pEx.InnerException
    Do Until ex2 Is Nothing
      msg = String.Format("{0} (inner: {1})", msg, ex2.Message)
      ex2 = ex2.InnerException
    Loop

    If (pAddlMessage Is Nothing) Then
      eventData.Message = msg
    Else
      eventData.Message = String.Format("{0} ({1})", msg, pAddlMessage)
    End If
    eventData.Severity = eSeverity.Error
    eventData.Category = pCategory

    eventData.Source = pEx.Source
    ' A pre-filled trace makes GatherExtendedData keep the exception's own trace rather than the
    ' current call stack.
    eventData.StackTrace = pEx.StackTrace

    'All error logging will automatically include extended data...
    LogMessage(eventData, , True)
  End Sub

  Public Shared Sub LogWarning(pMessage As String,
                               Optional pCategory As String = Nothing)
    LogMessage(pMessage, eSeverity.Warning, pCategory)
  End Sub

  Public Shared Sub LogImportant(pMessage As String,
                                 Optional pCategory As String = Nothing)
    LogMessage(pMessage, eSeverity.Important, pCategory)
  End Sub

  Public Shared Sub LogInformational(pMessage As String,
                                     Optional pCategory As String = Nothing)
    LogMessage(pMessage, eSeverity.Info, pCategory)
  End Sub

  Public Shared Sub LogDebug(pMessage As String,
                             Optional pCategory As String = Nothing)
    LogMessage(pMessage, eSeverity.Debug, pCategory)
  End Sub

  Public Shared Sub LogDebugFull(pMessage As String,
                             Optional pCategory As String = Nothing)
    If Not _started Then
      InitImpl(True)
    End If
    ' Unlike LogDebug, this forces extended data at Debug level.
    If (eSeverity.Debug < MasterLoggingLevel) Then
      Exit Sub
    End If

    Dim eventData As New EventData
    eventData.Message = pMessage
    eventData.Severity = eSeverity.Debug
    eventData.Category = pCategory

    'All full debug logging (TRACE) logging will automatically include extended data...
    LogMessage(eventData, , True)
  End Sub

  Public Shared Sub LogTrace(pMessage As String,
                             Optional pCategory As String = Nothing)
    LogMessage(pMessage, eSeverity.Trace, pCategory)
  End Sub


  Public Shared Function CreateTraceMessage(pMessage As String) As String
    ' Frame 1 is the caller of this function. The line number is 0 when no symbols are available.
    Dim stack As New Diagnostics.StackFrame(1, True)
    Dim method As MethodBase = stack.GetMethod
    Return String.Format("{0}.{1} ({2}): {3}", method.ReflectedType.Name, method.Name, stack.GetFileLineNumber, pMessage)
  End Function


  Public Shared Function IsLevel(pSeverity As eSeverity) As Boolean
    ' The comparison is numeric. With a master level of All (0), every severity passes, NotSet
    ' included.
    Return (pSeverity >= MasterLoggingLevel)
  End Function


  Public Shared Function IsTraceLevel() As Boolean
    Return (eSeverity.Trace >= MasterLoggingLevel)
  End Function


  Public Shared Function IsDebugLevel() As Boolean
    Return (eSeverity.Debug >= MasterLoggingLevel)
  End Function


  Public Shared Function GetExceptionDetails(pException As Exception, Optional pIncludeStackTrace As Boolean = False, Optional pMaxLevels As Integer = 5) As String
    Dim sb As New System.Text.StringBuilder()

    Dim i = 0
    Dim ex2 = pException
    Do
      sb.Append(ex2.Message)
      If (pIncludeStackTrace) Then
        ' AppendLine followed by vbCrLf leaves a blank line between entries when stack traces are
        ' included.
        sb.AppendLine(" " & ex2.StackTrace)
      End If
      sb.Append(vbCrLf)

      ex2 = ex2.InnerException
      i += 1
    Loop While (ex2 IsNot Nothing AndAlso i <= pMaxLevels)

    Return sb.ToString
  End Function


  Protected Shared Sub DefaultGatherData(pData As EventData)
    pData.Timestamp = DateTime.UtcNow
    pData.TimestampLocal = DateTime.Now
  End Sub


  Protected Shared Sub GatherExtendedData(pData As EventData)
    Dim stack As StackTrace = Nothing

    ' Fields are filled only when empty, so data from the caller or helper wins. The stack is
    ' captured at most once and reused for the source fields.
    If (String.IsNullOrEmpty(pData.StackTrace)) Then
      If (stack Is Nothing) Then
        stack = GetBackStackTrace()
      End If
      If (stack IsNot Nothing) Then
        pData.StackTrace = stack.ToString()
      End If
    End If

    If (String.IsNullOrEmpty(pData.SourceObject)) Then
      If (stack Is Nothing) Then
        stack = GetBackStackTrace()
      End If
      If (stack IsNot Nothing) Then
        Dim frame = stack.GetFrame(0)
        pData.SourceObject = frame.GetMethod().ReflectedType.Name
        pData.SourceMethod = frame.GetMethod().Name
        pData.SourceFileLocation = String.Format("{0}:{1}", frame.GetFileName, frame.GetFileLineNumber())
      End If
    End If

    If (String.IsNullOrEmpty(pData.User)) Then
      Try
        'This MAY fail without a user context.
        pData.User = Thread.CurrentPrincipal.Identity.Name
      Catch
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Returns the first calling stack depth from an external callee.
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Protected Shared Function GetBackStackTrace() As StackTrace
    Dim fullStack As New StackTrace(True)

    For i = 0 To fullStack.FrameCount
      Dim stackFrame = fullStack.GetFrame(i)
      Dim stackType = stackFrame.GetMethod().ReflectedType
      ' Both traces are taken in this method, so index i names the same frame in the new trace.
      ' Frame 0 of the result is the first caller outside Logging.
      If (stackType Is GetType(Logging)) Then
        Continue For
      End If

      Return New StackTrace(i, True)
    Next

    ' Nothing when every frame belongs to Logging, and callers test for it.
    Return Nothing
  End Function


  Protected Shared Sub SendEmail(pEventData As EventData)
    If String.IsNullOrWhiteSpace(_emailTo) Then
      Exit Sub
    End If

    'Duplicate check/block...
    If IsDuplicateEmailMessage(pEventData.Message, EmailFloodProtectionBlockPeriod) Then
      Exit Sub
    End If

    Dim smtp As String = _smtpServer
    If String.IsNullOrWhiteSpace(smtp) Then
      'Get list of servers otherwise...
      Try
        ' The MX lookup uses the host of _emailTo parsed as one address. If parsing or lookup
        ' throws, the server stays blank and localhost is used below.
        Dim dests = New Net.Mail.MailAddress(_emailTo)
        Dim hosts = Email.GetMxRecords(dests.Host)
        If hosts.Count > 0 Then
          smtp = hosts(0)
        End If
      Catch ex As Exception
        smtp = ""
      End Try
    End If
    If String.IsNullOrWhiteSpace(smtp) Then
      smtp = "127.0.0.1"      'Default to localhost as last resort...
    End If

    Try
      ' For example, "Error message from MyApp.Prod".
      Dim subject = String.Format("{0} message from {1}.{2}", pEventData.Severity.ToString(), AppName, AppEnvironment)

      Using server = New SmtpClient(smtp), msg = New MailMessage()
        msg.From = New MailAddress(_emailFrom)
        msg.Subject = subject
        msg.Body = If(FormatEventHelper Is Nothing, pEventData.Message, FormatEventHelper.Invoke(pEventData))

        ' Commas and semicolons both separate recipients.
        For Each address In _emailTo.Replace(",", ";").Split(";"c)
          msg.To.Add(address)
        Next

        server.Send(msg)
      End Using

    Catch ex As Exception
      ' This runs on the pool thread with no caller to report to, so the failure goes into the log
      ' file under the same lock and timeout.
      If Monitor.TryEnter(_lockTarget, 1000) Then
        Try
          Using fout = New StreamWriter(GetLogFilePath(), True)
            fout.WriteLine($"{DateTime.Now:yyyyMMdd.HHmmss}: [JalleRio.Logging] Error sending email notification: {ex.Message}")
          End Using
        Catch
        Finally
          Monitor.Exit(_lockTarget)
        End Try
      Else
        Debug.WriteLine("JalleRio.Logging.LogMessage: Timeout acquiring lock")
      End If
    End Try
  End Sub


  Private Shared _emailDuplicateCheck As New Dictionary(Of String, DateTime)
  Private Shared _lastEmailTime As DateTime

  ''' <summary>
  ''' Flood protection keys on the exact message text. A Nothing period turns it off and records
  ''' nothing. With a 10-minute period, message "X" sent at minute 0 is blocked at minute 5 and sent
  ''' again at minute 11. Blocked messages do not move _lastEmailTime, so repeats never stretch the
  ''' window.
  ''' </summary>
  Protected Shared Function IsDuplicateEmailMessage(pMessage As String, pBlockTime As TimeSpan?) As Boolean
    If Not pBlockTime.HasValue Then
      Return False
    End If

    SyncLock _emailDuplicateCheck
      Dim timeNow = DateTime.Now

      If (timeNow < _lastEmailTime.Add(pBlockTime.Value)) Then
        If _emailDuplicateCheck.ContainsKey(pMessage) Then
          If (timeNow < _emailDuplicateCheck(pMessage).Add(pBlockTime.Value)) Then
            Return True
          Else
            ' The expired entry is removed here so that the Add below does not throw on a
            ' duplicate key.
            _emailDuplicateCheck.Remove(pMessage)
          End If
        End If
      ElseIf (_emailDuplicateCheck.Count > 0) Then
        ' No e-mail has gone out within one block period, so every stored entry has expired and
        ' the whole table can be dropped at once.
        _emailDuplicateCheck.Clear()
      End If

      ' By this point the key is absent, removed or cleared, so Add cannot collide.
      _emailDuplicateCheck.Add(pMessage, timeNow)
      _lastEmailTime = timeNow

      Return False
    End SyncLock
  End Function


  ''' <summary>
  ''' Format the information for logging to the file.
  ''' </summary>
  ''' <param name="pEventData"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Protected Shared Function DefaultFormatter(pEventData As EventData) As String
    Dim sb As New StringBuilder
    sb.Append($"{pEventData.TimestampLocal:yyyyMMdd.HHmmss}: ")
    sb.AppendFormat("[{0}] ", pEventData.Severity.ToString)
    If (pEventData.Category IsNot Nothing) Then sb.AppendFormat("[{0}] ", pEventData.Category)
    If (pEventData.SourceObject IsNot Nothing) Then sb.AppendFormat("[{0}.{1} ({2})] ", pEventData.SourceObject, pEventData.SourceMethod, pEventData.SourceFileLocation)
    sb.Append(pEventData.Message)
    If (pEventData.Source IsNot Nothing) Then
      sb.AppendLine()
      sb.AppendFormat("Error source: {0}", pEventData.Source)
    End If
    If (pEventData.StackTrace IsNot Nothing) Then
      sb.AppendLine()
      sb.AppendLine("Stacktrace:")
      sb.AppendLine(pEventData.StackTrace)
      sb.Append("-----------------------------------------------------------------------")
    End If
    Return sb.ToString
  End Function

  ''' <summary>
  ''' Format the information for logging via email.
  ''' </summary>
  ''' <param name="pEventData"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Protected Shared Function DefaultEmailFormatter(pEventData As EventData) As String
    Dim sb As New StringBuilder

    sb.AppendFormat("Message: {0}", pEventData.Message)
    sb.AppendLine()
    sb.AppendFormat("Date: {0:yyyyMMdd.HHmmss}", pEventData.TimestampLocal)
    sb.AppendLine()
    sb.AppendFormat("Severity: {0}", pEventData.Severity.ToString)
    sb.AppendLine()

    If (pEventData.Category IsNot Nothing) Then
      sb.AppendFormat("Category: {0}", pEventData.Category)
      sb.AppendLine()
    End If
    If (pEventData.SourceObject IsNot Nothing) Then
      sb.AppendFormat("Source: {0}.{1} ({2})", pEventData.SourceObject, pEventData.SourceMethod, pEventData.SourceFileLocation)
      sb.AppendLine()
    End If

    If (pEventData.Source IsNot Nothing) Then
      sb.AppendFormat("Error source: {0}", pEventData.Source)
      sb.AppendLine()
    End If
    If (pEventData.StackTrace IsNot Nothing) Then
      sb.AppendLine("Stacktrace:")
      sb.AppendLine(pEventData.StackTrace)
    End If
    Return sb.ToString
  End Function

  Public Shared Function GetLogFilePath() As String
    Dim filePath As String

    ' The daily name is recomputed on every call, so the first write after midnight switches
    ' files. "logs\app.log" becomes "logs\app.yyyyMMdd.log".
    If (FileCreationMode = eFileCreationMode.OneFilePerDay) Then
      Dim baseLogFilepath = CreateFilepathsetPattern(_logFile)
      filePath = String.Format(baseLogFilepath, DateTime.Now.ToString("yyyyMMdd"))
    Else
      'Simple cases...
      If (String.IsNullOrEmpty(_currentLogFilepath)) Then
        If (FileCreationMode = eFileCreationMode.OneFilePerRun) Then
          Dim baseLogFilepath = CreateFilepathsetPattern(_logFile)
          filePath = String.Format(baseLogFilepath, DateTime.Now.ToString("yyyyMMdd-HHmmss"))
        Else
          filePath = _logFile
        End If
      Else
        filePath = _currentLogFilepath
      End If
    End If

    ' Cleanup runs only when the path changes, which means the first write and each daily
    ' rollover.
    If Not filePath.Equals(_currentLogFilepath) Then
      CleanupFiles(_logFile)
      _currentLogFilepath = filePath
    End If

    Return _currentLogFilepath
  End Function

  Protected Shared Sub CleanupFiles(pBaseFilename As String)
    ' Without an archive period every file is kept.
    If Not FileArchivePeriod.HasValue Then Exit Sub
    Dim basename = CreateFilenamesetPattern(pBaseFilename)
    ' The mask "app.*.log" matches only stamped files, never the plain "app.log" used in OneFile
    ' mode.
    Dim dirFiles = Directory.GetFiles(Path.GetDirectoryName(pBaseFilename), String.Format(basename, "*"))
    For Each file In dirFiles
      Dim info As New FileInfo(file)
      ' Files are aged by last write time. A delete that fails, such as on a file in use, is
      ' skipped.
      If (DateTime.Now > info.LastWriteTime.Add(FileArchivePeriod.Value)) Then
        Try
          info.Delete()
        Catch
        End Try
      End If
    Next
  End Sub

  Protected Shared Function CreateFilenamesetPattern(pBaseFilepath As String) As String
    ' This gives a filename-only pattern for the directory search mask. CreateFilepathsetPattern
    ' keeps the directory for writing.
    Return Path.GetFileNameWithoutExtension(pBaseFilepath) & ".{0}" & Path.GetExtension(pBaseFilepath)
  End Function

  Protected Shared Function CreateFilepathsetPattern(pBaseFilepath As String) As String
    Return Path.Combine(Path.GetDirectoryName(pBaseFilepath), Path.GetFileNameWithoutExtension(pBaseFilepath)) _
           & ".{0}" & Path.GetExtension(pBaseFilepath)
  End Function


  ''' <summary>
  ''' One instance flows through the helper, GatherExtendedData, listeners and the sinks, and each
  ''' may change it.
  ''' </summary>
  Public Class EventData
    Public Severity As eSeverity
    Public Category As String
    Public Message As String
    Public Timestamp As DateTime
    Public TimestampLocal As DateTime
    Public Source As String
    Public SourceObject As String
    Public SourceMethod As String
    Public SourceFileLocation As String
    Public StackTrace As String
    Public User As String
    Public ExtraInfo As String
  End Class

  ''' <summary>
  ''' It is meant for a Using block. If neither tracing nor aggregation is on at construction, the
  ''' instance does nothing, even if one is enabled before Dispose.
  ''' </summary>
  Public Class ExecutionTimer : Implements IDisposable
    'Private members
    Protected _name As String
    Protected _group As String
    Protected _timer As Stopwatch
    Protected _disabled As Boolean = False

    'Static members
    Protected Shared _lockTarget As New Object()

    'Static AGGREGATION members
    Protected Const NO_GROUP_GROUP = "NONE"
    Protected Shared _aggregateGroups As New Dictionary(Of String, Dictionary(Of String, TimerAggregator))
    ''' <summary>
    ''' When any aggregation is active, trace logging reflects the Stopwatch result rather than
    ''' the averages.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Shared _enableTraceLogging As Boolean = False
    ''' <summary>
    ''' Indicates whether aggregation is enabled; when this is non-zero, aggregates will be 
    ''' compiled over the life of the record.  If this is disabled, any previously aggregated 
    ''' data is erased.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Shared _enableAggregation As Boolean = False
    ''' <summary>
    ''' Indicates how many values should be retained in the History queue.  If this is zero or 
    ''' less, it is not retained.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Shared _keepHistoryCount As Int32 = 0
    ''' <summary>
    ''' Indicates whether to keep the FIRST values as we fill the History, or whether we keep 
    ''' the MOST RECENT values in a ring-buffer like fashion...
    ''' </summary>
    ''' <remarks></remarks>
    Protected Shared _keepHistoryMode As eKeepHistoryMode = eKeepHistoryMode.KeepFirst

    Public Enum eKeepHistoryMode
      KeepFirst = 1
      KeepLast = 2
    End Enum

#Region "  Main Class  "

    '********************************************************************
    '********************************************************************
    '********************************************************************
    'Everything here tracks individual pieces of the lifecycle.
    '

    Public Sub New(pName As String, Optional pGroup As String = NO_GROUP_GROUP)
      If _enableTraceLogging OrElse _enableAggregation Then
        _name = pName
        _group = pGroup

        _timer = New Stopwatch
        _timer.Start()

        ' MasterLoggingLevel <= Trace means All or Trace. Testing first avoids building the
        ' message only to drop it.
        If (_enableTraceLogging) AndAlso (MasterLoggingLevel <= eLogLevel.Trace) Then
          LogTrace($"ExecutionTimer: + Begin '{_name}'", "Performance")
        End If

      Else
        'Not tracing, not aggregating, so quietly pass through with NO OP!  
        _disabled = True
      End If
    End Sub

    ''' <summary>
    ''' Internal function used primarily for Dispose()-ing an entry.
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub Close()
      If Not _disabled Then
        _timer.Stop()

        If (_enableTraceLogging) AndAlso (MasterLoggingLevel <= eLogLevel.Trace) Then
          LogTrace($"ExecutionTimer: - End   '{_name}'  ({_timer.ElapsedMilliseconds} ms)", "Performance")
        End If

        ' This is rechecked at close. Disabling aggregation mid-run records nothing, and the
        ' disable has already cleared the tables.
        If _enableAggregation Then
          SyncLock _lockTarget
            ' GetAggregator may add dictionary entries, so it must run under _lockTarget.
            Dim aggregate = GetAggregator(_name, _group)
            Dim value = _timer.ElapsedMilliseconds

            aggregate.TotalMilliseconds += value
            aggregate.Count += 1

            If aggregate.MaxMilliseconds < value Then
              aggregate.MaxMilliseconds = value
            End If
            ' MinMilliseconds starts at Long.MaxValue and MaxMilliseconds at Long.MinValue, so the
            ' first value sets both.
            If aggregate.MinMilliseconds > value Then
              aggregate.MinMilliseconds = value
            End If

            If (_keepHistoryCount > 0) Then
              If (_keepHistoryMode = eKeepHistoryMode.KeepLast) Then
                'Keep the most recent n entries...
                While (aggregate.History.Count >= _keepHistoryCount)
                  aggregate.History.Dequeue()
                End While
                aggregate.History.Enqueue(New Tuple(Of DateTime, Long)(DateTime.Now, value))
              Else
                'Otherwise, fill just first N entries...
                If (aggregate.History.Count < _keepHistoryCount) Then
                  aggregate.History.Enqueue(New Tuple(Of DateTime, Long)(DateTime.Now, value))
                End If

              End If
            End If


          End SyncLock
        End If
      End If
    End Sub


#End Region    ' End of Main class region


#Region "  Statics  "

    '********************************************************************
    '********************************************************************
    '********************************************************************
    'Configuration (Statics) follow here
    '

    ''' <summary>
    ''' When set True, tracing messages are logged to the standard logging mechanism.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Property EnableTraceLogging As Boolean
      Get
        Return _enableTraceLogging
      End Get
      Set(value As Boolean)
        SyncLock _lockTarget
          _enableTraceLogging = value
        End SyncLock
      End Set
    End Property


    ''' <summary>
    ''' Sets whether AGGREGATION logging is active.
    ''' </summary>
    ''' <remarks>Trace logging turns into "point-to-point" logging (last value only,
    ''' switches over to aggregated, average information... the last aggregated value
    ''' is still stored for later referral.  
    ''' 
    ''' NOTE that ClearAggregate should be !*!very carefully*!!* (if ever) used; as a 
    ''' rule, set to True once and never change.</remarks>
    Public Shared Property EnableAggregation As Boolean
      Get
        Return _enableAggregation
      End Get
      Set(value As Boolean)
        SyncLock _lockTarget
          _enableAggregation = value
          ' Disabling drops all aggregates, so re-enabling starts from zero.
          If Not _enableAggregation Then
            _aggregateGroups.Clear()
          End If
        End SyncLock
      End Set
    End Property

    Public Shared Property KeepHistoryCount As Int32
      Get
        Return _keepHistoryCount
      End Get
      Set(value As Int32)
        SyncLock _lockTarget
          _keepHistoryCount = value
        End SyncLock
      End Set
    End Property
    Public Shared Property KeepHistoryMode As eKeepHistoryMode
      Get
        Return _keepHistoryMode
      End Get
      Set(value As eKeepHistoryMode)
        SyncLock _lockTarget
          _keepHistoryMode = value
        End SyncLock
      End Set
    End Property

    Public Shared Function GetAggregate(pName As String, Optional pGroupName As String = NO_GROUP_GROUP) As TimerAggregator
      SyncLock _lockTarget
        If _aggregateGroups.ContainsKey(pGroupName) Then
          Dim groupInst = _aggregateGroups(pGroupName)
          If groupInst.ContainsKey(pName) Then
            ' MemberwiseClone is shallow, so the clone shares the live History queue.
            Return groupInst(pName).Clone()
          Else
            Return Nothing
          End If
        Else
          Return Nothing
        End If
      End SyncLock
    End Function


    Public Shared Function GetAggregates(Optional pGroupName As String = NO_GROUP_GROUP) As ICollection(Of TimerAggregator)
      SyncLock _lockTarget
        If _aggregateGroups.ContainsKey(pGroupName) Then
          Dim groupInst = _aggregateGroups(pGroupName)
          Return groupInst.Values.Select(Function(a) a.Clone()).ToList
        Else
          Return New List(Of TimerAggregator)()
        End If
      End SyncLock
    End Function


    Public Shared Function GetAllAggregates() As ICollection(Of TimerAggregator)
      SyncLock _lockTarget
        Return _aggregateGroups.Values.SelectMany(Function(grp) grp.Values, Function(grp, a) a.Clone()).ToList
      End SyncLock
    End Function


    Public Shared Sub ClearAggregate(pName As String, Optional pGroupName As String = NO_GROUP_GROUP)
      SyncLock _lockTarget
        If _aggregateGroups.ContainsKey(pGroupName) Then
          Dim groupInst = _aggregateGroups(pGroupName)
          If groupInst.ContainsKey(pName) Then
            groupInst.Remove(pName)
          End If
        End If
      End SyncLock
    End Sub


    Public Shared Sub ClearAggregates(Optional pGroupName As String = NO_GROUP_GROUP)
      SyncLock _lockTarget
        If _aggregateGroups.ContainsKey(pGroupName) Then
          _aggregateGroups.Remove(pGroupName)
        End If
      End SyncLock
    End Sub


    Public Shared Sub ClearAllAggregates()
      SyncLock _lockTarget
        _aggregateGroups.Clear()
      End SyncLock
    End Sub


    Protected Shared Function GetAggregator(pName As String, pGroupName As String) As TimerAggregator
      ' A Nothing group shares the "NONE" bucket, since a dictionary key cannot be Nothing.
      If (pGroupName Is Nothing) Then
        pGroupName = NO_GROUP_GROUP
      End If

      Dim aggregate As TimerAggregator
      Dim groupInst As Dictionary(Of String, TimerAggregator)

      If _aggregateGroups.ContainsKey(pGroupName) Then
        groupInst = _aggregateGroups(pGroupName)
      Else
        groupInst = New Dictionary(Of String, TimerAggregator)()
        _aggregateGroups.Add(pGroupName, groupInst)
      End If

      If groupInst.ContainsKey(pName) Then
        aggregate = groupInst(pName)
      Else
        aggregate = New TimerAggregator
        aggregate.Name = pName
        aggregate.Group = pGroupName
        groupInst.Add(pName, aggregate)
      End If

      Return aggregate
    End Function

#End Region  ' End of Statics region


#Region "  ExecutionTimer.TimerAggregator  "

    Public Class TimerAggregator
      Public Property Name As String
      Public Property Group As String

      Public Sub New()
        Count = 0
        TotalMilliseconds = 0
        MinMilliseconds = Long.MaxValue
        MaxMilliseconds = Long.MinValue
        History = New Queue(Of Tuple(Of DateTime, Long))()
      End Sub

      Public Property TotalMilliseconds As Long
      Public Property Count As Long
      Public ReadOnly Property AverageMilliseconds As Double
        Get
          ' With Total 250 and Count 4 this gives 62.5. Aggregators are created only in Close and
          ' counted at once, so Count is at least 1.
          Return TotalMilliseconds / Count
        End Get
      End Property
      Public Property MinMilliseconds As Long
      Public Property MaxMilliseconds As Long

      Public Property History As Queue(Of Tuple(Of DateTime, Long))

      Friend Function Clone() As TimerAggregator
        Return DirectCast(Me.MemberwiseClone(), TimerAggregator)
      End Function
    End Class

#End Region  ' End of ExecutionTimer.TimerAggregator class region


#Region "  ExecutionTimer.IDisposable Support  "

    '********************************************************************
    '********************************************************************
    '********************************************************************
    'Set up to use with Using().  That's how it has to be used...
    '

    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
      If Not disposedValue Then
        If disposing Then
          ' Close runs only from Dispose(True), and disposedValue makes a second Dispose do
          ' nothing.
          Close()
        End If
      End If
      disposedValue = True
    End Sub


    ''' <summary>
    ''' Stop and close the timer, adding the results to the LOG...
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

#End Region  ' End of ExecutionTimer.IDisposable Support


  End Class

End Class
