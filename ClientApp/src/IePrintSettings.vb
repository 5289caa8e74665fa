Imports Microsoft.Win32

''' <summary>
''' Saves the current user's Internet Explorer page-setup header, footer and four margins,
''' overwrites them, and writes the saved values back on Restore or Dispose, so a Using block limits
''' the change to its own scope.
''' </summary>
Public Class IePrintSettings
    Implements IDisposable

    ''' <summary>
    ''' Set once Backup has read all six values; Restore does nothing until then, so it never writes
    ''' values that were never read.
    ''' </summary>
    Private _backedUp As Boolean = False
    Private _origHeader As String
    Private _origFooter As String
    Private _origMarginTop As Double
    Private _origMarginBottom As Double
    Private _origMarginLeft As Double
    Private _origMarginRight As Double

    Private Const _baseKey As String = "HKEY_CURRENT_USER\Software\Microsoft\Internet Explorer\PageSetup"

    ''' <summary>
    ''' Backup runs first, and if it fails nothing is written; a repeat call keeps the first saved
    ''' values, so Restore returns to the state before the first Change.
    ''' </summary>
    Public Sub Change(pHeader As String, pFooter As String, pMarginTop As Double, pMarginBottom As Double, pMarginLeft As Double, pMarginRight As Double)
        If Not Backup() Then
            Exit Sub
        End If
        Try
            SetRegValue(_baseKey, "header", pHeader)
            SetRegValue(_baseKey, "footer", pFooter)
            SetRegValue(_baseKey, "margin_top", pMarginTop)
            SetRegValue(_baseKey, "margin_bottom", pMarginBottom)
            SetRegValue(_baseKey, "margin_left", pMarginLeft)
            SetRegValue(_baseKey, "margin_right", pMarginRight)
        Catch ex As Exception

        End Try
    End Sub

    Private Function GetRegValue(Of TPayload)(pKey As String, pName As String, pDefault As TPayload) As TPayload
        ' Registry.GetValue yields pDefault when the value name is missing and Nothing when the
        ' key itself is missing.
        Dim value As Object = Registry.GetValue(pKey, pName, pDefault)
        Try
            Return CType(JalleRio.Utilities.ChangeType(value, GetType(TPayload)), TPayload)
        Catch ex As Exception
            ' Any failure converting the stored value to TPayload falls back to pDefault, e.g. 0.5
            ' for a margin.
            Return pDefault
        End Try
    End Function

    Private Sub SetRegValue(pKey As String, pName As String, pValue As Object)
        ' Every value, margins included, is stored as a REG_SZ string through CStr, so a margin of
        ' 0 becomes "0".
        Registry.SetValue(pKey, pName, CStr(pValue), RegistryValueKind.String)
    End Sub

    Public Function Backup() As Boolean
        If _backedUp Then Return True
        Try
            _origHeader = GetRegValue(_baseKey, "header", "")
            _origFooter = GetRegValue(_baseKey, "footer", "")
            _origMarginTop = GetRegValue(_baseKey, "margin_top", 0.5)
            _origMarginBottom = GetRegValue(_baseKey, "margin_bottom", 0.5)
            _origMarginLeft = GetRegValue(_baseKey, "margin_left", 0.5)
            _origMarginRight = GetRegValue(_baseKey, "margin_right", 0.5)
            ' The flag is set only after all six reads succeed; an exception from any read leaves
            ' it False and makes Backup return False.
            _backedUp = True
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Restore()
        If Not _backedUp Then Exit Sub
        SetRegValue(_baseKey, "header", _origHeader)
        SetRegValue(_baseKey, "footer", _origFooter)
        SetRegValue(_baseKey, "margin_top", _origMarginTop)
        SetRegValue(_baseKey, "margin_bottom", _origMarginBottom)
        SetRegValue(_baseKey, "margin_left", _origMarginLeft)
        SetRegValue(_baseKey, "margin_right", _origMarginRight)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Only the explicit Dispose path restores the registry, and that is the path a
                ' Using block takes when it ends.
                Restore()
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
