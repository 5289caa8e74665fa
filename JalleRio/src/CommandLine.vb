Imports System.Text.RegularExpressions

Public Class CommandLine

	'**************************************************************
	'Return the collection of key/value pairs from the arguments array.
	'Argument keys begin with leader punctuation (-, -- or /).
	'Argument keys and values may be separated by an optional =/:
	'Argument values may be surrounded by optional quote chars.
	'If the argument only contains a key value (with neither an =/: mark
	'ahead of it not any value after it), than the key value will be
	'assigned the string 'true' to indicate that it was present in the
	'arguments list.
	Public Shared Function GetArguments(pArgsArray As String()) As Dictionary(Of String, String)
		' Keys are case-sensitive, and the first occurrence of a key wins.
		Dim lRtn As New Dictionary(Of String, String)
		' Splits off a leading -, -- or / and then the first = or : after it, giving at most 3
		' parts: "--name=Bob" gives "", "name", "Bob"; "-v" gives "", "v"; a bare "Bob" or
		' "C:\file" stays one part.
		Dim ssArgFmt As Regex = New Regex("^-{1,2}|^/|(?<=^(?:-{1,2}|/)[^=:]*)[=:]", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
		' Strips one optional quote at each end, independently.
		Dim ssTrimQuotesFmt As Regex = New Regex("^['""]?(.*?)['""]?$", RegexOptions.IgnoreCase Or RegexOptions.Compiled)
		Dim lPending As String = Nothing

		For Each lArg As String In pArgsArray
			Dim lSplit As String() = ssArgFmt.Split(lArg, 3)
			Select Case lSplit.Length
				Case 1
					'ingnore any value if there is no key
					If lPending IsNot Nothing Then
						If Not lRtn.ContainsKey(lPending) Then
							lSplit(0) = ssTrimQuotesFmt.Replace(lSplit(0), "$1")
							lRtn.Add(lPending, lSplit(0))
						End If
						lPending = Nothing
					End If
				Case 2
					'If pending was not set yet (because there was no value after it) then set it now
					If lPending IsNot Nothing Then
						If Not lRtn.ContainsKey(lPending) Then lRtn.Add(lPending, "true")
					End If
					lPending = lSplit(1)
				Case 3
					'If pending was not set yet (because there was no value after it) then set it now
					If lPending IsNot Nothing Then
						If Not lRtn.ContainsKey(lPending) Then lRtn.Add(lPending, "true")
					End If
					lPending = lSplit(1)
					If Not lRtn.ContainsKey(lPending) Then
						lSplit(2) = ssTrimQuotesFmt.Replace(lSplit(2), "$1")
						lRtn.Add(lPending, lSplit(2))
					End If
					lPending = Nothing
			End Select
		Next

		'If pending was not set yet (because there was no value after it) then set it now
		If lPending IsNot Nothing Then
			If Not lRtn.ContainsKey(lPending) Then lRtn.Add(lPending, "true")
		End If
		Return lRtn
	End Function

End Class
