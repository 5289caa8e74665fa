Public Class Utilities

  Public Shared Function AlphaNumeric(pData As String) As String
    Return New String(pData.Where(AddressOf Char.IsLetterOrDigit).ToArray())
  End Function

  Public Shared Function NumbersOnly(pData As String) As String
    Return New String(pData.Where(AddressOf Char.IsDigit).ToArray())
  End Function

  Public Shared Function CharsOnly(pData As String) As String
    Return New String(pData.Where(AddressOf Char.IsLetter).ToArray())
  End Function

  ''' <summary>
  ''' Convert.ChangeType that also takes Nullable targets (Nothing stays Nothing) and passes through a
  ''' value that already is of the type.
  ''' </summary>
  Public Shared Function ChangeType(pValue As Object, pType As Type) As Object
    If pValue Is Nothing OrElse pType.IsInstanceOfType(pValue) Then Return pValue
    Return Convert.ChangeType(pValue, pType.exGetNaturalType())
  End Function

End Class
