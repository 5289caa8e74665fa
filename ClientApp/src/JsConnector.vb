Imports JalleRio

Public Class JsConnector

    Public Function ExchangeHello(ByVal pName As String) As String
        General.DisplayMessage($"Hello, '{pName}' (from ClientApp)")
        Return "ClientApp"
    End Function

    Public Function StartNotepad() As Boolean
        Process.Start("notepad.exe")
        Return True
    End Function

    Public Function LogonDomain() As String
        Return General.Settings.GetString("Misc.LogonDomain", "")
    End Function

    ''' <summary>
    ''' Writes the HTML to a temp file, blanks the page header and footer and zeroes the margins for
    ''' the duration of the print, then prints through mshtml's PrintHTML entry point in rundll32.
    ''' </summary>
    Public Function PrintHtml(pHtml As String) As Boolean
        Dim file As String = General.TempFiles.GetTempFilename("PrintHtml", "htm")
        ' This write sits outside the Try, so an I/O failure here propagates to the caller instead
        ' of returning False.
        IO.File.WriteAllText(file, pHtml)
        Try
            Using printSettings As New IePrintSettings
                printSettings.Change("", "", 0, 0, 0, 0)
                Using p As New Process
                    p.StartInfo.FileName = "rundll32.exe"
                    p.StartInfo.Arguments = $"mshtml.dll,PrintHTML ""{file}"""
                    p.Start()
                    ' Waiting keeps the Using block open until printing ends, so Dispose does not
                    ' restore the page setup too early.
                    p.WaitForExit()
                End Using
            End Using
            Return True
        Catch ex As Exception
            Logging.LogError(ex)
            General.DisplayError("Error printing document.")
            Return False
        End Try
    End Function

End Class
