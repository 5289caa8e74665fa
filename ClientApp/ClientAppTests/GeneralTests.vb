Imports System.IO
Imports ClientApp
Imports Xunit

''' <summary>
''' ClientApp's jobs without its main window: settings, receipt codes, printer choice, start and end.
''' </summary>
Public Class GeneralTests

    ''' <summary>
    ''' Reads a key back through a separate MySettings over the same MySettings file, so the asserts
    ''' check what was saved rather than General.Settings; an absent key gives Nothing.
    ''' </summary>
    Private Shared Function Saved(pKey As String) As String
        Return New JalleRio.MySettings(JalleRio.MySettings.eSource.File, "MySettings").GetString(pKey, Nothing)
    End Function

    <Fact>
    Sub SettingsDialog_RejectsBadCodesThenSaves()
        FreshInit("App.Environment", "Development")
        Dim lResult As DialogResult
        ' Launch shows the dialog modally and returns only when it closes, so it runs on its own
        ' STA thread while this thread answers it; lResult is set at that point.
        Dim lThread = RunSta(Sub() lResult = frmSettings.Launch())
        Dim lPrinters As New List(Of Object)
        ' The printer list is copied before anything is selected; Receipt and Office must be
        ' installed printers on the test machine, as the asserts further down check.
        Answer(Of frmSettings)(Nothing, Sub(f)
            lPrinters.AddRange(f.lstReceiptPrinter.Items.Cast(Of Object))
            f.txtLogonDomain.Text = "CORP"
            f.lstReceiptPrinter.SelectedItem = "Receipt"
            f.lstDefaultPrinter.SelectedItem = "Office"
            ' Both code fields are bad: CInt fails on x, and 300 does not fit in a byte, so
            ' StringToBytes gives Nothing for each.
            f.txtOpenDrawerCodes.Text = "27,x"
            f.txtCutPaperCodes.Text = "300"
            ' Save opens a modal box: click it from the dialog's loop, not here.
            f.BeginInvoke(New Action(AddressOf f.btnSave.PerformClick))
        End Sub)
        ' One Invalid Data box names both fields; pressing OK leaves the settings dialog open with
        ' nothing saved, hence the Null for the logon domain.
        Dim lMessage As String = AnswerBox("Invalid Data")
        Assert.Contains("Open Drawer Codes are invalid.", lMessage)
        Assert.Contains("Cut Paper Codes are invalid.", lMessage)
        Assert.Null(Saved("Misc.LogonDomain"))

        ' A blank cut code is accepted where a bad one is not; this second Save closes the dialog
        ' with OK.
        Answer(Of frmSettings)(Nothing, Sub(f)
            f.txtOpenDrawerCodes.Text = "27,112,1"
            f.txtCutPaperCodes.Text = ""
            f.btnSave.PerformClick()
        End Sub)
        Done(lThread)
        Assert.Equal(DialogResult.OK, lResult)
        Assert.Contains("Receipt", lPrinters)
        Assert.Contains("Office", lPrinters)
        ' Values are read back in key order, so each expected value sits at its key's position.
        Assert.Equal({"CORP", "Office", "Receipt", "27,112,1", ""},
                     {"Misc.LogonDomain", "Printer.Default", "Printer.Receipt", "Printer.Receipt.OpenDrawer", "Printer.Receipt.CutPaper"}.Select(AddressOf Saved))
    End Sub

    <Fact>
    Sub ReceiptPrinter_UsesUserCodesOrDefaults()
        FreshInit("App.Environment", "Development")
        ' FreshInit wrote no receipt codes, so both calls fall back to the built-in sequences.
        Dim lDefault As New ReceiptPrinter()
        lDefault.AddOpenDrawer()
        lDefault.AddCutPaper()
        ' ESC p 0 @ 0xF0, then ESC i.
        Assert.Equal({27, 112, 0, 64, 240, 27, 105}, lDefault.GetRawText().Select(AddressOf AscW))

        ' Codes set before the next printer adds them replace the defaults outright: six bytes,
        ' with nothing of the defaults left.
        General.Settings.SetValue("Printer.Receipt.OpenDrawer", "27,112,1")
        General.Settings.SetValue("Printer.Receipt.CutPaper", "29,86,0")
        Dim lUser As New ReceiptPrinter()
        lUser.AddOpenDrawer()
        lUser.AddCutPaper()
        Assert.Equal({27, 112, 1, 29, 86, 0}, lUser.GetRawText().Select(AddressOf AscW))
    End Sub

    <Fact>
    Sub StringToBytes_GoodBadAndBlank()
        ' CInt ignores the space before 112, and 255 is the top of the byte range.
        Assert.Equal(New Byte() {27, 112, 255}, General.StringToBytes("27, 112,255"))
        ' One bad item makes the whole result Nothing rather than a shorter array.
        Assert.Null(General.StringToBytes("27,x"))
        Assert.Null(General.StringToBytes(" "))
    End Sub

    <Fact>
    Sub GetPrinter_ConfiguredOrAsks()
        ' Gone is not an installed printer, so a request for the Default class falls through to
        ' the dialog.
        FreshInit("App.Environment", "Development", "Printer.Receipt", "Receipt", "Printer.Default", "Gone")
        Assert.Equal("Receipt", General.GetPrinter("Receipt"))

        ' No class means Default, whose printer is not installed: the settings dialog asks; Cancel gives none.
        Dim lPrinter As String = "?"
        ' GetPrinter blocks inside frmSettings.Launch, so it runs on an STA thread while this
        ' thread cancels the dialog.
        Dim lThread = RunSta(Sub() lPrinter = General.GetPrinter(Nothing))
        Dim lMessage As String = Nothing
        Answer(Of frmSettings)(Nothing, Sub(f)
            lMessage = f.lblMessage.Text
            f.btnCancel.PerformClick()
        End Sub)
        Done(lThread)
        Assert.Null(lPrinter)
        Assert.Equal("Please configure your Default printer", lMessage)
    End Sub

    <Theory>
    <InlineData("Development", "", "http://localhost:8035", True, False)>
    <InlineData("Test", "true", "http://test.shop.example", False, False)>
    <InlineData("", "", "https://shop.example", False, True)>
    Sub Init_ChoosesBaseUrlAndPathsPerEnvironment(pEnvironment As String, pDebug As String, pUrl As String, pInAppFolder As Boolean, pRestrict As Boolean)
        FreshInit("App.Environment", pEnvironment, "DebugMode", pDebug)
        Try
            Assert.Equal(pUrl, General.BaseUrl)
            Assert.Equal(pRestrict, General.RestrictUrl)
            Assert.True(General.AllowOpenCashDrawer)
            ' The application folder is expected only for Development with DebugMode blank, which
            ' then defaults on; the other rows expect the system temp folder.
            Dim lLogPath As String = If(pInAppFolder, Application.StartupPath, Path.GetTempPath())
            Assert.Equal(lLogPath.TrimEnd("/"c), General.LogPath.TrimEnd("/"c))
            Assert.Equal(Path.Combine(lLogPath, If(pInAppFolder, "Temp", "ClientApp")), General.TempPath)
            Assert.True(Directory.Exists(General.TempPath))
        Finally
            General.TempFiles.Dispose()
            ' In the app folder (here the test host's): leave nothing there.
            If pInAppFolder Then File.Delete(Path.Combine(General.LogPath, "ClientApp.log"))
        End Try
    End Sub

    <Fact>
    Sub Shutdown_EmptiesAndRemovesTempFolder()
        FreshInit("App.Environment", "Development")
        File.WriteAllText(Path.Combine(General.TempPath, "left.htm"), "x")
        General.Shutdown()
        Assert.False(Directory.Exists(General.TempPath))
    End Sub

End Class
