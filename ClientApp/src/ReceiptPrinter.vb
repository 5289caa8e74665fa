Imports JalleRio

''' <summary>
''' Collects receipt text and printer control bytes in memory in call order; GetRawText hands the
''' whole buffer out as a string for RawPrinterHelper.SendStringToPrinter.
''' </summary>
Public Class ReceiptPrinter
    Private _buffer As New System.IO.MemoryStream
    Private _pos As Integer = 0
    Private _userOpenDrawerCodes As Byte()
    Private _userCutPaperCodes As Byte()

    Public Sub New()
        ' A configured sequence replaces the built-in cut and drawer bytes whenever StringToBytes
        ' returns an array rather than Nothing.
        _userOpenDrawerCodes = General.StringToBytes(General.Settings.GetString("Printer.Receipt.OpenDrawer", ""))
        _userCutPaperCodes = General.StringToBytes(General.Settings.GetString("Printer.Receipt.CutPaper", ""))
    End Sub

    Public Sub AddLine(pText As String)
        ' ASCII encoding turns any character above 127 into "?", so AddBytes is the route for any
        ' other byte values.
        Dim lineBytes As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(pText)
        AddBytes(lineBytes)
        AddNewline()
    End Sub

    Private Sub AddNewline()
        AddBytes(New Byte() {&HA, &HD})
    End Sub

    Public Sub AddBytes(pBytes As Byte())
        _buffer.Write(pBytes, 0, pBytes.Length)
    End Sub
    Public Sub AddBarcode(pText As String)
        Dim sText As String = "{0}{1}"

        ' The text gets a fixed leading character, and the header value 6 + sNum.Length grows with
        ' it: pText "123" gives a 4-character sNum and the value 10.
        Dim sNum As String = String.Format(sText, (Convert.ToChar(&H41)).ToString(), pText)

        Dim txt As String = "{0}{1}{2}{3}{4}{5}{6}{7}{8}{9}{10}{11}"


        Dim s As String = String.Format(txt, _
            (Convert.ToChar(&H1B)).ToString(), (Convert.ToChar(&H28)).ToString(), _
            (Convert.ToChar(&H42)).ToString(), (Convert.ToChar(6 + sNum.Length)).ToString(), (Convert.ToChar(&H0)).ToString(), _
            (Convert.ToChar(&H6)).ToString(), (Convert.ToChar(&H2)).ToString(), (Convert.ToChar(&H0)).ToString(), _
            (Convert.ToChar(&H24)).ToString(), (Convert.ToChar(&H1)).ToString(), (Convert.ToChar(&H1)).ToString(), _
            sNum)

        ' AddLine ASCII-encodes the whole sequence and appends a line break after it.
        AddLine(s)
    End Sub


    Public Sub AddCutPaper()
        If _userCutPaperCodes IsNot Nothing Then
            AddBytes(_userCutPaperCodes)
        Else
            AddBytes(New Byte() {&H1B, &H69})
        End If
    End Sub

    Public Sub AddOpenDrawer()
        If _userOpenDrawerCodes IsNot Nothing Then
            AddBytes(_userOpenDrawerCodes)
        Else
            AddBytes(New Byte() {&H1B, &H70, &H0, &H40, &HF0})
        End If
    End Sub

    Public Function GetRawText() As String
        ' ISO-8859-1 keeps each byte as one character, so control codes above 127 survive.
        Return System.Text.Encoding.GetEncoding(28591).GetString(_buffer.ToArray)
    End Function


End Class
