''' <summary>
''' Pairs an integer id with a display label; ToString returns the label, and the shared helpers
''' read the id from loosely typed objects and find a pair by id in an untyped collection.
''' </summary>
Public Class IdLabelPair

#Region "Init/Dispose"

  Sub New(pId As Integer, pLabel As String)
    Id = pId
    Label = pLabel
  End Sub

#End Region

#Region "Overrides"

  Public Overrides Function ToString() As String
    Return Label
  End Function

#End Region

#Region "Properties"

  Property Id As Integer

  Property Label As String

#End Region

#Region "Shared Methods"

  ''' <summary>
  ''' Returns Nothing for Nothing or for any object that is not an IdLabelPair.
  ''' </summary>
  Public Shared Function GetId(pILPair As Object) As Integer?
    If (pILPair Is Nothing) OrElse (Not TypeOf pILPair Is IdLabelPair) Then
      Return Nothing
    Else
      Dim lILPair As IdLabelPair = pILPair
      Return lILPair.Id
    End If
  End Function

  ''' <summary>
  ''' Returns the first pair whose Id equals pIdVal and skips items of other types. It returns
  ''' Nothing when pIdVal is empty or nothing matches.
  ''' </summary>
  Public Shared Function FindInList(pCollection As System.Collections.IEnumerable, pIdVal As Integer?) As IdLabelPair
    If (Not pIdVal.HasValue) Then
      Return Nothing
    Else
      For Each lItem In pCollection
        If (TypeOf lItem Is IdLabelPair) Then
          Dim lItemId As Integer? = IdLabelPair.GetId(lItem)
          If (lItemId.Equals(pIdVal)) Then
            Return lItem
          End If

        End If
      Next
    End If

    Return Nothing
  End Function

#End Region

End Class
