''' <summary>
''' Pairs any value with a text label; ToString returns the label, so items from
''' CodedEnum.GetObjectLabelList print as their enum descriptions.
''' </summary>
Public Class ObjectLabelPair

#Region "Init/Dispose"

  Sub New(pValue As Object, pLabel As String)
    Value = pValue
    Label = pLabel
  End Sub

#End Region

#Region "Overrides"

  Public Overrides Function ToString() As String
    Return Label
  End Function

#End Region

#Region "Properties"

  Property Value As Object

  Property Label As String

#End Region

End Class
