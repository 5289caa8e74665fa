Imports JalleRio

Public Class RawPrinterHelper
    ''' <summary>
    ''' Opens a handle to the named printer; passing IntPtr.Zero for pd uses the printer's default
    ''' settings.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("winspool.Drv", EntryPoint:="OpenPrinterW", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Unicode, ExactSpelling:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall)> _
    Public Shared Function OpenPrinter(ByVal src As String, ByRef hPrinter As IntPtr, ByVal pd As IntPtr) As Boolean
    End Function


    ''' <summary>
    ''' Releases the handle from OpenPrinter; SendBytesToPrinter calls it whenever OpenPrinter
    ''' succeeded.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("winspool.Drv", EntryPoint:="ClosePrinter", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Unicode, ExactSpelling:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall)> _
    Public Shared Function ClosePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function


    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Sequential, CharSet:=System.Runtime.InteropServices.CharSet.Unicode)> _
    Structure DOCINFOW
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public pDocName As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public pOutputFile As String
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.LPWStr)> Public pDataType As String
    End Structure

    <System.Runtime.InteropServices.DllImport("winspool.Drv", EntryPoint:="StartDocPrinterW", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Unicode, ExactSpelling:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall)> _
    Public Shared Function StartDocPrinter(ByVal hPrinter As IntPtr, ByVal level As Int32, ByRef pDI As DOCINFOW) As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("winspool.Drv", EntryPoint:="EndDocPrinter", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Unicode, ExactSpelling:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall)> _
    Public Shared Function EndDocPrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' StartPagePrinter and EndPagePrinter bracket the single page that carries all bytes of the
    ''' job.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("winspool.Drv", EntryPoint:="StartPagePrinter", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Unicode, ExactSpelling:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall)> _
    Public Shared Function StartPagePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function


    <System.Runtime.InteropServices.DllImport("winspool.Drv", EntryPoint:="EndPagePrinter", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Unicode, ExactSpelling:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall)> _
    Public Shared Function EndPagePrinter(ByVal hPrinter As IntPtr) As Boolean
    End Function


    ''' <summary>
    ''' Sends dwCount bytes from unmanaged memory to the open page; dwWritten receives how many were
    ''' accepted.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("winspool.Drv", EntryPoint:="WritePrinter", SetLastError:=True, CharSet:=System.Runtime.InteropServices.CharSet.Unicode, ExactSpelling:=True, CallingConvention:=System.Runtime.InteropServices.CallingConvention.StdCall)> _
    Public Shared Function WritePrinter(ByVal hPrinter As IntPtr, ByVal pBytes As IntPtr, ByVal dwCount As Int32, ByRef dwWritten As Int32) As Boolean
    End Function


    ''' <summary>
    ''' Turns the string into bytes, copies them into CoTaskMem memory because WritePrinter takes a
    ''' raw pointer, sends them, and then frees the block.
    ''' </summary>
    Public Shared Function SendStringToPrinter(szPrinterName As String, szString As String) As Boolean
        Dim pBytes As IntPtr
        Dim dwCount As Int32
        ' ISO-8859-1 turns each character back into the byte it came from (see ReceiptPrinter.GetRawText).
        Dim bytes As Byte() = System.Text.Encoding.GetEncoding(28591).GetBytes(szString)
        ' For text whose characters are all below 256, one byte comes out per character, so 12
        ' characters give a dwCount of 12.
        dwCount = bytes.Length
        pBytes = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(dwCount)
        System.Runtime.InteropServices.Marshal.Copy(bytes, 0, pBytes, dwCount)
        SendStringToPrinter = SendBytesToPrinter(szPrinterName, pBytes, dwCount)
        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(pBytes)
    End Function

    ''' <summary>
    ''' Reads the whole file into memory, copies it to unmanaged memory and sends it as one raw job
    ''' through SendBytesToPrinter.
    ''' </summary>
    Public Shared Function SendFileToPrinter(szPrinterName As String, szFileName As String) As Boolean

        Dim fs As New System.IO.FileStream(szFileName, System.IO.FileMode.Open)
        Dim br As New System.IO.BinaryReader(fs)
        Dim bytes(fs.Length) As Byte
        Dim bSuccess As Boolean
        Dim pUnmanagedBytes As IntPtr

        bytes = br.ReadBytes(fs.Length)
        pUnmanagedBytes = System.Runtime.InteropServices.Marshal.AllocCoTaskMem(fs.Length)
        System.Runtime.InteropServices.Marshal.Copy(bytes, 0, pUnmanagedBytes, fs.Length)
        bSuccess = SendBytesToPrinter(szPrinterName, pUnmanagedBytes, fs.Length)
        System.Runtime.InteropServices.Marshal.FreeCoTaskMem(pUnmanagedBytes)
        fs.Close()
        Return bSuccess
    End Function

    ''' <summary>
    ''' Runs one spooler job: open printer, start document, start page, write, then end page, end
    ''' document and close, each end call made only when the matching start succeeded. The result is
    ''' True only when WritePrinter reports success.
    ''' </summary>
    Public Shared Function SendBytesToPrinter(szPrinterName As String, pBytes As IntPtr, dwCount As Int32) As Boolean
        Dim hPrinter As IntPtr
        Dim dwError As Int32
        Dim dwWritten As Int32
        Dim di As New DOCINFOW()
        Dim bSuccess As Boolean

        di.pDocName = "RAW Document"
        ' The RAW data type makes the spooler pass the bytes to the printer unchanged, so control
        ' codes from ReceiptPrinter reach the device as written.
        di.pDataType = "RAW"

        bSuccess = False

        If OpenPrinter(szPrinterName, hPrinter, IntPtr.Zero) Then
            ' Level 1 tells StartDocPrinter that di is a DOC_INFO_1 structure; pOutputFile stays
            ' Nothing, so output goes to the printer rather than to a file.
            If StartDocPrinter(hPrinter, 1, di) Then
                If StartPagePrinter(hPrinter) Then
                    bSuccess = WritePrinter(hPrinter, pBytes, dwCount, dwWritten)
                    EndPagePrinter(hPrinter)
                End If
                EndDocPrinter(hPrinter)
            End If
            ClosePrinter(hPrinter)
        End If

        If bSuccess = False Then
            dwError = System.Runtime.InteropServices.Marshal.GetLastWin32Error()
        End If
        Return bSuccess
    End Function

End Class
