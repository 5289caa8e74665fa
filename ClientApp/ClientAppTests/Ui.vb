Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports ClientApp
Imports Xunit

' General, Logging, CefRuntime and MySettings.config are process-wide: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: a fresh start of General, waiting, and acting on dialogs like a user.
''' </summary>
Friend Module Ui

    ''' <summary>
    ''' Writes MySettings.config (key, value, ...) and runs General.Init as a new process would, before Logging starts.
    ''' </summary>
    Sub FreshInit(ParamArray pSettings() As String)
        ' Without DebugMode, Development logs and keeps temp files in the system temp folder, not in the test host's.
        If Not pSettings.Contains("DebugMode") Then pSettings = pSettings.Concat({"DebugMode", "false"}).ToArray()
        Dim lConfig = <configuration><appSettings><%= From i In Enumerable.Range(0, pSettings.Length \ 2) Select <add key=<%= pSettings(2 * i) %> value=<%= pSettings(2 * i + 1) %>/> %></appSettings></configuration>
        lConfig.Save(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MySettings.config"))
        GetType(JalleRio.Logging).GetField("_started", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, False)
        GetType(JalleRio.Logging).GetField("_currentLogFilepath", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
        General.Init()
    End Sub

    Sub WaitFor(pCheck As Func(Of Boolean), pWhat As String)
        Dim lClock As Stopwatch = Stopwatch.StartNew()
        Do Until pCheck()
            Assert.True(lClock.Elapsed.TotalSeconds < 15, "Timed out waiting for " & pWhat)
            Thread.Sleep(50)
        Loop
    End Sub

    Function RunSta(pShow As Action) As Thread
        Dim lThread As New Thread(Sub() pShow()) With {.IsBackground = True}
        lThread.SetApartmentState(ApartmentState.STA)
        lThread.Start()
        Return lThread
    End Function

    Sub Done(pThread As Thread)
        Assert.True(pThread.Join(15000), "The dialog did not close")
    End Sub

    Sub Done(pCall As IAsyncResult)
        Assert.True(pCall.AsyncWaitHandle.WaitOne(15000), "The action did not finish")
    End Sub

    ''' <summary>
    ''' Waits for an open T (titled pTitle, if given) whose Load has run (Mono's is_loaded: a form is
    ''' Visible already while it loads), then runs pUser on that form's own thread.
    ''' </summary>
    Sub Answer(Of T As Form)(pTitle As String, pUser As Action(Of T))
        Dim lForm As T = Nothing
        Dim lLoaded As FieldInfo = GetType(Form).GetField("is_loaded", BindingFlags.NonPublic Or BindingFlags.Instance)
        WaitFor(Function()
            Try
                lForm = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(f) f.Visible AndAlso CBool(lLoaded.GetValue(f)) AndAlso (pTitle Is Nothing OrElse f.Text = pTitle))
            Catch ex As InvalidOperationException
            End Try
            Return lForm IsNot Nothing
        End Function, "a dialog")
        lForm.Invoke(pUser, lForm)
    End Sub

    ''' <summary>
    ''' Presses OK on the message box titled pTitle and returns its text (Mono's msgbox_text).
    ''' </summary>
    Function AnswerBox(pTitle As String) As String
        Dim lText As String = Nothing
        Answer(Of Form)(pTitle, Sub(f)
            lText = CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
            Press(f, "OK")
        End Sub)
        Return lText
    End Function

    Sub Press(pForm As Control, pText As String)
        All(pForm).OfType(Of Button).First(Function(b) b.Text = pText).PerformClick()
    End Sub

    Function All(pParent As Control) As IEnumerable(Of Control)
        Return pParent.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(All(c)))
    End Function

    ''' <summary>
    ''' Runs pAction and returns the new document in $PRINT_SPOOL that matches pPattern.
    ''' </summary>
    Function Spooled(pPattern As String, pAction As Action) As Byte()
        Dim lSpool As String = Environment.GetEnvironmentVariable("PRINT_SPOOL")
        Dim lOld As String() = Directory.GetFiles(lSpool, pPattern)
        pAction()
        Dim lNew As String() = Nothing
        WaitFor(Function()
            lNew = Directory.GetFiles(lSpool, pPattern).Except(lOld).ToArray()
            Return lNew.Any() AndAlso New FileInfo(lNew(0)).Length > 0
        End Function, "a new " & pPattern)
        Thread.Sleep(100)
        Return File.ReadAllBytes(lNew.Single())
    End Function

End Module
