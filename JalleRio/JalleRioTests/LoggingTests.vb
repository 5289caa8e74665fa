Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading
Imports JalleRio
Imports Xunit

' Logging, SessionManager (which logs), the thread principal and the config file are shared state.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit builds a new instance for each test, so the constructor and Dispose wrap every test with a
''' fresh folder and a reset Logging.
''' </summary>
Public Class LoggingTests
  Implements IDisposable

  ''' <summary>
  ''' The GUID in "N" form gives a folder name that no earlier run or other instance shares, so the
  ''' file-count and file-exists checks see only this test's logs.
  ''' </summary>
  Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "JalleRioTests." & Guid.NewGuid().ToString("N"))

  Sub New()
    Directory.CreateDirectory(_dir)
    ResetLogging()
  End Sub

  ''' <summary>
  ''' Logging is reset again before the folder is deleted, so a sink pointing into the deleted
  ''' folder is not carried into the next test. Delete with True also removes the log files written
  ''' inside the folder.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    ResetLogging()
    Directory.Delete(_dir, True)
  End Sub

  ''' <summary>
  ''' Back to a Logging that has not started, has no sinks and ignores App.config.
  ''' </summary>
  Private Shared Sub ResetLogging()
    ' Clears Logging's private shared fields by name through reflection. If one of these fields is
    ' renamed, GetField returns Nothing and SetValue throws, so every test fails in its
    ' constructor.
    For Each lName As String In {"_started", "_enableFileSink", "_enableEmailSink", "_currentLogFilepath", "_fileLoggingLevel", "_emailLoggingLevel"}
      Dim lField As FieldInfo = GetType(Logging).GetField(lName, BindingFlags.NonPublic Or BindingFlags.Static)
      ' CObj types the If operator as Object, so non-Boolean fields get Nothing. Without it the
      ' result would be typed Boolean, and a string field would be handed False.
      lField.SetValue(Nothing, If(lField.FieldType Is GetType(Boolean), CObj(False), Nothing))
    Next
    Logging.IgnoreAppSettings = True
    Logging.MasterLoggingLevel = Logging.eLogLevel.All
    Logging.FileCreationMode = Logging.eFileCreationMode.OneFile
    Logging.FileArchivePeriod = Nothing
    Logging.EmailFloodProtectionBlockPeriod = Nothing
  End Sub

  <Fact>
  Sub FirstLogCall_TakesLevelAndFileFromAppConfig()
    Dim lFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ConfigLog.log")
    File.Delete(lFile)
    Try
      Logging.IgnoreAppSettings = False
      Logging.LogInformational("below warn")
      Logging.LogWarning("from config")
      Assert.Equal(lFile, Logging.GetLogFilePath())
      Assert.EndsWith("[Warning] from config", Assert.Single(File.ReadAllLines(lFile)))
    Finally
      File.Delete(lFile)
    End Try
  End Sub

  <Fact>
  Sub Levels_GateEventsButUnconditionalPasses()
    Dim lMessages As New List(Of String)
    ' Substring(17) cuts off the "yyyyMMdd.HHmmss: " prefix, which is 15 stamp characters plus a
    ' colon and a space. That leaves "[Severity] text" to compare.
    Dim lHandler As Logging.LogMessageEventEventHandler = Sub(pMessage) lMessages.Add(pMessage.Substring(17))
    ' With the master level at Warning, the Informational call is dropped and the warning passes.
    ' LogUnconditional is delivered regardless of the level.
    Logging.MasterLoggingLevel = Logging.eLogLevel.Warning
    AddHandler Logging.LogMessageEvent, lHandler
    Try
      Logging.LogInformational("a")
      Logging.LogWarning("b")
      Logging.LogUnconditional("c", Logging.eSeverity.Info)
    Finally
      ' The event is shared, so a handler left attached would keep collecting messages from later
      ' tests.
      RemoveHandler Logging.LogMessageEvent, lHandler
    End Try
    Assert.Equal({"[Warning] b", "[Info] c"}, lMessages)
    Assert.True(Logging.IsLevel(Logging.eSeverity.Warning))
    Assert.False(Logging.IsLevel(Logging.eSeverity.Info))
    Assert.False(Logging.IsDebugLevel())
  End Sub

  <Fact>
  Sub LogError_PassesExceptionChainAndCallerToLogEvent()
    ' The expected message is the outer exception's message, then the inner one's as "(inner:
    ' ...)", then the extra text in parentheses. SourceObject is expected to be the calling class,
    ' although no class is passed in.
    Dim lData As Logging.EventData = Nothing
    Dim lHandler As Logging.LogEventEventHandler = Sub(pData) lData = pData
    AddHandler Logging.LogEvent, lHandler
    Try
      Logging.LogError(New InvalidOperationException("outer", New Exception("inner")), "while saving", "Db")
    Finally
      RemoveHandler Logging.LogEvent, lHandler
    End Try
    Assert.Equal(Logging.eSeverity.Error, lData.Severity)
    Assert.Equal("outer (inner: inner) (while saving)", lData.Message)
    Assert.Equal("Db", lData.Category)
    Assert.Equal(NameOf(LoggingTests), lData.SourceObject)
    Assert.NotNull(lData.StackTrace)
  End Sub

  <Fact>
  Sub FileSink_WritesStampedLineAtFileLevel()
    ' The path has no extension, and ".log" is expected to be added. The Debug line is below the
    ' Info file level, so exactly one line is written.
    Logging.EnableFileLogSink(Logging.eLogLevel.Info, Path.Combine(_dir, "app"))
    Logging.LogDebug("hidden")
    Logging.LogWarning("disk full", "Disk")
    Dim lPath As String = Logging.GetLogFilePath()
    Assert.Equal(Path.Combine(_dir, "app.log"), lPath)
    Dim lMatch As Match = Regex.Match(Assert.Single(File.ReadAllLines(lPath)), "^(\d{8}\.\d{6}): \[Warning\] \[Disk\] disk full$")
    Assert.True(lMatch.Success)
    ' The stamp is compared with Date.Now, so it is expected in local time. The one-minute window
    ' allows for a slow run.
    Dim lStamp As Date = Date.ParseExact(lMatch.Groups(1).Value, "yyyyMMdd.HHmmss", CultureInfo.InvariantCulture)
    Assert.InRange((Date.Now - lStamp).TotalMinutes, -1, 1)
  End Sub

  <Theory>
  <InlineData(Logging.eFileCreationMode.OneFilePerDay, "^app\.\d{8}\.log$")>
  <InlineData(Logging.eFileCreationMode.OneFilePerRun, "^app\.\d{8}-\d{6}\.log$")>
  Sub FileSink_StampedModesNameFilesAndDropOldOnes(pMode As Logging.eFileCreationMode, pPattern As String)
    ' Setup: a stamped file with a write time 10 days back, a stamped file with a current write
    ' time, and a plain app.log also 10 days back. With a 7-day archive period, only the first of
    ' these is expected to be deleted.
    Dim lOld As String = Path.Combine(_dir, "app.19990101.log")
    Dim lRecent As String = Path.Combine(_dir, "app.20990101.log")
    Dim lPlain As String = Path.Combine(_dir, "app.log")
    For Each lFile As String In {lOld, lRecent, lPlain}
      File.WriteAllText(lFile, "x")
    Next
    File.SetLastWriteTime(lOld, Date.Now.AddDays(-10))
    File.SetLastWriteTime(lPlain, Date.Now.AddDays(-10))
    Logging.FileCreationMode = pMode
    Logging.FileArchivePeriod = TimeSpan.FromDays(7)
    ' No level is given, yet both Informational lines are expected in the file. The ".log" on the
    ' given path is not doubled, and the stamp goes between "app" and the extension.
    Logging.EnableFileLogSink(Nothing, lPlain)
    Logging.LogInformational("one")
    Logging.LogInformational("two")
    Dim lPath As String = Logging.GetLogFilePath()
    Assert.Matches(pPattern, Path.GetFileName(lPath))
    Assert.Equal(2, File.ReadAllLines(lPath).Length)
    Assert.False(File.Exists(lOld))
    Assert.True(File.Exists(lRecent))
    Assert.True(File.Exists(lPlain))
  End Sub

  <Fact>
  Sub FileSink_WithoutArchivePeriodKeepsOldFiles()
    Dim lOld As String = Path.Combine(_dir, "app.19990101.log")
    File.WriteAllText(lOld, "x")
    File.SetLastWriteTime(lOld, Date.Now.AddDays(-10))
    Logging.FileCreationMode = Logging.eFileCreationMode.OneFilePerDay
    Logging.EnableFileLogSink(Nothing, Path.Combine(_dir, "app"))
    Logging.LogInformational("one")
    Assert.Single(File.ReadAllLines(Logging.GetLogFilePath()))
    Assert.True(File.Exists(lOld))
  End Sub

  ' The sink takes only a host and SmtpClient(host) uses port 25 (root here).
  <Fact>
  Sub EmailSink_MailsAtItsLevelOncePerTextWithinFloodPeriod()
    Using lSmtp As New SmtpListener()
      ' The GUID makes the text unique, so the body match below can only hit this test's mail.
      Dim lText As String = "disk full " & Guid.NewGuid().ToString("N")
      ' Within the 5-minute block period, the second identical warning is expected to be
      ' suppressed. The Informational call is below the Warning e-mail level. That leaves one
      ' warning mail and one error mail.
      Logging.EmailFloodProtectionBlockPeriod = TimeSpan.FromMinutes(5)
      Logging.EnableEmailLogSink(Logging.eLogLevel.Warning, "ops@example.com", "app@example.com", "127.0.0.1")
      Logging.LogInformational("below the e-mail level")
      Logging.LogWarning(lText)
      Logging.LogWarning(lText)
      Logging.LogError("printer gone")
      lSmtp.WaitFor(2)
      ' Once two mails have arrived, this pause gives a third mail, if one were sent, time to
      ' reach the listener before the count is checked.
      Thread.Sleep(500)
      Assert.Equal(2, lSmtp.Mails.Count)
      Dim lWarning As String = Assert.Single(lSmtp.Mails, Function(pMail) pMail.Contains("Subject: Warning message from JalleRioTests.Test"))
      ' The mail body carries the same stamped line format as the file sink, starting on its own
      ' line.
      Assert.Matches("\n\d{8}\.\d{6}: \[Warning\] " & lText, lWarning)
      Assert.Contains(lSmtp.Mails, Function(pMail) pMail.Contains("Subject: Error message from JalleRioTests.Test") AndAlso pMail.Contains("[Error] ") AndAlso pMail.Contains("printer gone"))
    End Using
  End Sub

  <Fact>
  Sub ExecutionTimer_AggregatesCountMinMax()
    ' This timer starts while aggregation is off. The count of 2 below shows it is not aggregated,
    ' even though it is disposed after aggregation is turned on.
    Dim lIgnored As New Logging.ExecutionTimer("load", "grp")
    Logging.ExecutionTimer.EnableAggregation = True
    Try
      lIgnored.Dispose()
      For Each lMs As Integer In {10, 150}
        Using lTimer As New Logging.ExecutionTimer("load", "grp")
          Thread.Sleep(lMs)
        End Using
      Next
      Dim lAggregate As Logging.ExecutionTimer.TimerAggregator = Logging.ExecutionTimer.GetAggregate("load", "grp")
      Assert.Equal(2, lAggregate.Count)
      ' Sleeps of 10 and 150 ms land in these ranges, with room for timer granularity and
      ' scheduling delay. With exactly two samples, the total equals min plus max.
      Assert.InRange(lAggregate.MinMilliseconds, 5, 139)
      Assert.InRange(lAggregate.MaxMilliseconds, 140, 5000)
      Assert.Equal(lAggregate.MinMilliseconds + lAggregate.MaxMilliseconds, lAggregate.TotalMilliseconds)
    Finally
      ' The flag is shared, so it is turned off even when an assertion fails.
      Logging.ExecutionTimer.EnableAggregation = False
    End Try
  End Sub

End Class

''' <summary>
''' Just enough SMTP on 127.0.0.1:25 to take mails; keeps the DATA text of each.
''' </summary>
Friend Class SmtpListener
  Implements IDisposable

  ''' <summary>
  ''' Serve adds to Mails on a pool thread while the test thread reads it.
  ''' </summary>
  Private ReadOnly _listener As New TcpListener(IPAddress.Loopback, 25)
  Public ReadOnly Mails As New List(Of String)

  Sub New()
    ' ReuseAddress lets a new listener bind port 25 while the previous test's closed connections
    ' still linger on it.
    _listener.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
    _listener.Start()
    ' Serve runs in the background, so the constructor returns as soon as Start has the port
    ' listening, and the sink can connect right away.
    Task.Run(AddressOf Serve)
  End Sub

  ''' <summary>
  ''' Handles one connection at a time. It greets with 220 and answers each command with 250, except
  ''' DATA, which gets 354 and switches to collecting text, and QUIT, which gets 221 and closes the
  ''' connection before returning to accept the next one. In DATA mode, lines are collected until a
  ''' lone "." stores the text.
  ''' </summary>
  Private Sub Serve()
    Try
      Do
        Using lClient As TcpClient = _listener.AcceptTcpClient(), lStream As NetworkStream = lClient.GetStream(),
              lIn As New StreamReader(lStream), lOut As New StreamWriter(lStream) With {.AutoFlush = True, .NewLine = vbCrLf}
          lOut.WriteLine("220 test")
          ' Nothing means command mode; a builder means message text is being collected.
          Dim lData As Text.StringBuilder = Nothing
          Dim lLine As String = lIn.ReadLine()
          Do Until lLine Is Nothing
            If lData Is Nothing Then
              lOut.WriteLine(If(lLine.StartsWith("DATA"), "354 go", If(lLine.StartsWith("QUIT"), "221 bye", "250 ok")))
              ' Exit Do leaves only the inner read loop, so the Using block closes this client and
              ' the outer loop accepts the next one.
              If lLine.StartsWith("QUIT") Then Exit Do
              If lLine.StartsWith("DATA") Then lData = New Text.StringBuilder()
            ElseIf lLine = "." Then
              SyncLock Mails
                Mails.Add(lData.ToString())
              End SyncLock
              lData = Nothing
              lOut.WriteLine("250 ok")
            Else
              lData.AppendLine(lLine)
            End If
            lLine = lIn.ReadLine()
          Loop
        End Using
      Loop
    Catch ' Stop ends AcceptTcpClient
    End Try
  End Sub

  ''' <summary>
  ''' Polls every 50 ms for at most 10 seconds. On timeout it returns quietly, and the caller's
  ''' count assertion reports the failure.
  ''' </summary>
  Public Sub WaitFor(pCount As Integer)
    Dim lWatch As Stopwatch = Stopwatch.StartNew()
    Do While Mails.Count < pCount AndAlso lWatch.ElapsedMilliseconds < 10000
      Thread.Sleep(50)
    Loop
  End Sub

  ''' <summary>
  ''' Closing the listener also frees port 25, so the next test's listener can bind it.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    _listener.Stop()
  End Sub

End Class
