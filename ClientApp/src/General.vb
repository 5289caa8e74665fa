Imports JalleRio

''' <summary>
''' Shared application state, filled by Init from MySettings and read through the properties below;
''' Init has to run before any of them, and Shutdown ends it.
''' </summary>
Public Class General

    ''' <summary>
    ''' Stays empty until Init picks the address for the environment.
    ''' </summary>
    Private Shared _baseUrl As String = ""
    Private Shared _appEnvironment As eEnvironment
    Private Shared _restrictUrl As Boolean
    Private Shared _logPath As String
    Private Shared _tempFiles As TempDirectory
    Private Shared _debugMode As Boolean
    Private Shared _allowOpenCashDrawer As Boolean
    Private Shared _settings As MySettings

    Public Shared Sub Init()
        ' Created first, because every later step of Init reads it through the Settings property.
        _settings = New MySettings(MySettings.eSource.File, "MySettings")
        _appEnvironment = Settings.GetEnum(Of eEnvironment)("App.Environment", eEnvironment.Production)
        ' DebugMode defaults on only in Development; an explicit value overrides that default.
        _debugMode = Settings.GetBoolean("DebugMode", _appEnvironment = eEnvironment.Development)
        _allowOpenCashDrawer = Settings.GetBoolean("AllowOpenCashDrawer", True)
        ' Logs go to the system temp folder, or to the startup folder for Development with
        ' DebugMode; the path is set before the file sink below, which builds its path from
        ' LogPath.
        _logPath = IO.Path.GetTempPath
        If _debugMode AndAlso _appEnvironment = eEnvironment.Development Then
            _logPath = Application.StartupPath
        End If
        Dim logLevel As Logging.eLogLevel = Settings.GetEnum(Of Logging.eLogLevel)("Logging.LogFileLevel", Logging.eLogLevel.Info)
        Logging.MasterLoggingLevel = Logging.eLogLevel.Off
        Logging.EnableFileLogSink(logLevel, IO.Path.Combine(General.LogPath, "ClientApp.log"))
        Logging.FileCreationMode = Logging.eFileCreationMode.OneFile
        Logging.FileArchivePeriod = TimeSpan.FromDays(7)
        Logging.LogInformational("Starting up...")
        Logging.LogDebug($"Logging to '{Logging.GetLogFilePath}'.")
        Select Case _appEnvironment
            Case JalleRio.eEnvironment.Development
                _baseUrl = "http://localhost:8035"
            Case JalleRio.eEnvironment.Test
                _baseUrl = "http://test.shop.example"
            Case JalleRio.eEnvironment.Cert
                _baseUrl = "http://cert.shop.example"
            Case JalleRio.eEnvironment.Demo
                _baseUrl = "http://demo.shop.example"
            Case JalleRio.eEnvironment.Production
                _baseUrl = "https://shop.example"
            Case Else
                Throw New Exception("Unable to determine environment")
        End Select
        ' RestrictUrl defaults on, but DebugMode forces it off regardless of the setting: Test
        ' with DebugMode true gives False.
        _restrictUrl = Settings.GetBoolean("RestrictUrl", True)
        If _debugMode Then
            _restrictUrl = False
        End If
        ' Uses the same condition as the log folder: a Temp folder beside the program, otherwise a
        ' ClientApp folder, which the tests expect under the system temp folder.
        If _debugMode AndAlso _appEnvironment = eEnvironment.Development Then
            _tempFiles = New TempDirectory(Application.StartupPath, "Temp")
        Else
            _tempFiles = New TempDirectory(Nothing, "ClientApp")
        End If
        Logging.LogDebug($"Using Temp directory '{General.TempPath}'.")
    End Sub

    Public Shared Sub Shutdown()
        Logging.LogInformational("Shutting down...")
        ' Pending finalizers run before deleting so that anything they release is freed first; if
        ' files remain, there is one more try after ten seconds, then only a warning.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        _tempFiles.DeleteContents()
        If Not _tempFiles.IsEmpty Then
            System.Threading.Thread.Sleep(10000)
            GC.Collect()
            GC.WaitForPendingFinalizers()
            _tempFiles.DeleteContents()
            If Not _tempFiles.IsEmpty Then
                Logging.LogWarning("Unable to delete temp directory")
            End If
        End If
        ' Disposed whether or not emptying worked.
        _tempFiles.Dispose()
    End Sub

    Public Shared ReadOnly Property Settings As MySettings
        Get
            Return _settings
        End Get
    End Property

    Public Shared ReadOnly Property AppEnvironment As eEnvironment
        Get
            Return _appEnvironment
        End Get
    End Property

    Public Shared ReadOnly Property RestrictUrl As Boolean
        Get
            Return _restrictUrl
        End Get
    End Property

    Public Shared ReadOnly Property DebugMode As Boolean
        Get
            Return _debugMode
        End Get
    End Property

    Public Shared ReadOnly Property AllowOpenCashDrawer As Boolean
        Get
            Return _allowOpenCashDrawer
        End Get
    End Property

    Public Shared ReadOnly Property BaseUrl As String
        Get
            Return _baseUrl
        End Get
    End Property

    Public Shared ReadOnly Property TempFiles As TempDirectory
        Get
            Return _tempFiles
        End Get
    End Property

    Public Shared ReadOnly Property TempPath As String
        Get
            ' Throws before Init, while _tempFiles is still Nothing.
            Return _tempFiles.Path
        End Get
    End Property

    Public Shared ReadOnly Property LogPath As String
        Get
            Return _logPath
        End Get
    End Property

    Public Shared ReadOnly Property ExePath As String
        Get
            ' The folder of the executing assembly's file, not the working directory.
            Return System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        End Get
    End Property

    Public Shared Sub DisplayError(pMessage As String)
        ' Callers and tests find these boxes by their titles, Error and Message.
        MessageBox.Show(pMessage, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Public Shared Sub DisplayMessage(pMessage As String)
        MessageBox.Show(pMessage, "Message", MessageBoxButtons.OK, MessageBoxIcon.Information)
    End Sub

    Public Shared Function GetInstalledPrinters() As IList(Of String)
        Dim out As New List(Of String)
        For Each printerName As String In System.Drawing.Printing.PrinterSettings.InstalledPrinters
            out.Add(printerName)
        Next
        Return out
    End Function

    Public Shared Function GetPrinter(pClass As String) As String
        ' Nothing or empty means the Default class, so the key read is Printer.Default.
        If String.IsNullOrEmpty(pClass) Then pClass = "Default"
        Dim printerName As String = Settings.GetString("Printer." & pClass, "")
        ' A missing or uninstalled name opens the settings dialog; e.g. Printer.Default = Gone
        ' shows Please configure your Default printer, and Cancel returns Nothing.
        If String.IsNullOrEmpty(printerName) OrElse Not GetInstalledPrinters.Contains(printerName) Then
            Dim title As String = $"Please configure your {pClass} printer"
            If frmSettings.Launch(title) <> DialogResult.OK Then
                Return Nothing
            End If
            ' After OK, the newly saved name is returned as it stands.
            printerName = Settings.GetString("Printer." & pClass, "")
        End If
        Return printerName
    End Function

    ''' <summary>
    ''' Turns a comma list of decimal numbers into bytes, e.g. "27, 112,255" gives 27, 112, 255;
    ''' blank input, or any item that fails, gives Nothing, and a failure is logged.
    ''' </summary>
    Public Shared Function StringToBytes(pData As String) As Byte()
        Try
            If Not String.IsNullOrWhiteSpace(pData) Then
                Dim bytes As New List(Of Byte)
                For Each V As String In Split(pData, ",")
                    ' Convert.ToByte throws for values outside 0 to 255, and CInt throws for text
                    ' that is not a number; both are caught below.
                    bytes.Add(Convert.ToByte(CInt(V)))
                Next
                Return bytes.ToArray
            End If
        Catch ex As Exception
            Logging.LogError(ex)
        End Try
        Return Nothing
    End Function

End Class
