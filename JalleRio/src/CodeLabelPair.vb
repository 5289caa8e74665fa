''' <summary>
''' Pairs a code with a display label. ToString yields the label so that lists show it. FindInList
''' returns the first pair in any collection whose code equals the given one, compared
''' case-sensitively.
''' </summary>
Public Structure CodeLabelPair
	Public Property Code As String
	Public Property Label As String

	Public Sub New(pCode As String, pLabel As String)
		Me.Code = pCode
		Me.Label = pLabel
	End Sub

	Public Overrides Function ToString() As String
		Return Label
	End Function

	Public Shared Function GetCode(pCLPair As Object) As String
		If pCLPair Is Nothing OrElse Not TypeOf pCLPair Is CodeLabelPair Then Return Nothing

		Return CType(pCLPair, CodeLabelPair).Code
	End Function

	Public Shared Function FindInList(pCollection As IEnumerable, pCodeVal As String) As CodeLabelPair
		Dim lItem As CodeLabelPair

		' A null code returns the same thing as no match: an empty structure whose Code and Label
		' are both Nothing.
		If pCodeVal Is Nothing Then Return lItem

		For Each lObj As Object In pCollection
			If Not TypeOf lObj Is CodeLabelPair Then Continue For
			Dim lCode As String = CodeLabelPair.GetCode(lObj)
			If Not pCodeVal.Equals(lCode) Then Continue For
			Return CType(lObj, CodeLabelPair)
		Next

		Return lItem
	End Function

End Structure
