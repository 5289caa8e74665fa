Imports System.IO
Imports System.Text
Imports ClientApp
Imports Xunit

''' <summary>
''' The paths that send raw bytes to the receipt printer and start the print programs; what they
''' print lands in $PRINT_SPOOL.
''' </summary>
Partial Public Class MainWindowTests

    <Fact>
    Sub OpenCashDrawer_SendsDefaultDrawerCode()
        ' The fixture sets no OpenDrawer code, so the default drawer bytes arrive as a
        ' Receipt-*.prn document.
        Dim lBytes As Byte() = Spooled("Receipt-*.prn", Sub() Done(_app.Click(_frm.mnuOpenCashDrawer)))
        Assert.Equal(New Byte() {27, 112, 0, 64, 240}, lBytes)
    End Sub

    <Fact>
    Sub TestPrinter_SendsLinesAndUserCutCode()
        ' The user cut code replaces the default at the end of the test print; Finally clears it,
        ' because later tests share these settings.
        General.Settings.SetValue("Printer.Receipt.CutPaper", "29,86,0")
        Try
            Dim lBytes As Byte() = Spooled("Receipt-*.prn", Sub() Done(_app.Click(_frm.mnuTestPrinter)))
            ' Lines are joined with LF then CR; the two empty items leave two separators after the
            ' last text line, so LF CR LF CR comes before the cut bytes.
            Dim lLines As String = String.Join(vbLf & vbCr, "Custom Lense                99.00", "Custom Frame               199.00",
                                               "Tinting                      8.50", "1234567890123456789012345678901234567890xx", "", "")
            Assert.Equal(Encoding.ASCII.GetBytes(lLines).Concat({29, 86, 0}), lBytes)
        Finally
            General.Settings.SetValue("Printer.Receipt.CutPaper", "")
        End Try
    End Sub

    <Fact>
    Sub PrintPage_SendsPageSourceToDefaultPrinter()
        Dim lBrowser = _app.Go(General.BaseUrl, "Shop - Home")
        ' The page source arrives as an Office-*.htm document in UTF-8, the same text that
        ' GetSource returns.
        Dim lBytes As Byte() = Spooled("Office-*.htm", Sub() Done(_app.Click(_frm.mnuPrint)))
        Assert.Equal(lBrowser.GetSource(), Encoding.UTF8.GetString(lBytes))
    End Sub

    <Fact>
    Sub PageCalls_PrintHtmlAndStartNotepad()
        Dim lSpool As String = Environment.GetEnvironmentVariable("PRINT_SPOOL")
        Dim lOld As String() = Directory.GetFiles(lSpool, "Office-*.htm")
        ' PrintHtml waits for the print program: the document is there once the call answers.
        Dim lBrowser = _app.Go("http://clientapp/PrintHtml?pHtml=%3Cp%3EPaid%3C%2Fp%3E")
        Assert.Equal("true", lBrowser.GetSource())
        Assert.Equal("<p>Paid</p>", File.ReadAllText(Directory.GetFiles(lSpool, "Office-*.htm").Except(lOld).Single()))

        Dim lLog As String = Path.Combine(lSpool, "programs.log")
        ' Earlier notepad.exe lines are counted first because programs.log is shared; the new line
        ' may arrive after the page answers, hence WaitFor.
        Dim lCount As Integer = If(File.Exists(lLog), File.ReadAllLines(lLog).Count(Function(l) l = "notepad.exe"), 0)
        _app.Go("http://clientapp/StartNotepad")
        Assert.Equal("true", lBrowser.GetSource())
        WaitFor(Function() File.Exists(lLog) AndAlso File.ReadAllLines(lLog).Count(Function(l) l = "notepad.exe") = lCount + 1, "notepad.exe")
    End Sub

    <Fact>
    Sub ReceiptDownload_IsSavedAndPrintedToReceiptPrinter()
        Dim lUrl As String = General.BaseUrl & "/receipt.pdf?DownloadType=Receipt"
        ' A download with DownloadType=Receipt is both kept in the temp folder and printed as
        ' Receipt-*.pdf, which the two asserts check.
        Dim lBytes As Byte() = Spooled("Receipt-*.pdf", Sub() _app.Ui(Sub() _app.Panel().Browser.LoadUrl(lUrl)))
        Dim lReceipt As Byte() = File.ReadAllBytes(Path.Combine(_app.ShopDir, "receipt.pdf"))
        Assert.Equal(lReceipt, lBytes)
        Assert.Contains(Directory.GetFiles(General.TempPath, "receipt*.pdf"), Function(f) File.ReadAllBytes(f).SequenceEqual(lReceipt))
    End Sub

End Class
