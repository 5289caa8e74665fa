' Maps enum members to short text codes, descriptions, categories and a hidden flag, all declared
' through the nested attributes. The first request for an enum type reflects over it once and
' caches two dictionaries for that type, one keyed by member name and one by code, both
' case-insensitive. Every public method then reads only these caches. GetCode and GetDescription
' go from value to name to entry, GetByCode goes from code to entry to value, and the list methods
' filter the name cache by hidden flag and category.
Imports System.ComponentModel
Imports System.Reflection

Public Class CodedEnum

	'This class provides a way to define coded enums (enums with short text strings as underlying values).
	'Using conversion methods here allows you to use the text strings to map to the enum values.

#Region " Public Methods "
	' Return the code that represents this enum value
	Public Shared Function GetCode(pEnumVal As [Enum]) As String
		' The member's ToString name is the key, so a value that names no single member, such as
		' an undefined number or a flags combination, is missing and the indexer throws
		' KeyNotFoundException.
		Return GetCodedValuesByName(pEnumVal.GetType())(pEnumVal.ToString()).Code
	End Function

	' Return the description that represents this enum value
	Public Shared Function GetDescription(pEnumVal As [Enum]) As String
		Return GetCodedValuesByName(pEnumVal.GetType())(pEnumVal.ToString()).Description
	End Function

	' Return the description associated with the code value passed.
	' Returns nothing if code value is not found.
	Public Shared Function GetDescription(Of TEnum As Structure)(pCode As String) As String
		Dim lLookup As IDictionary(Of String, CodedValues) = GetCodedValuesByCode(GetType(TEnum))

		' Codes match ignoring case, so with code "A" declared, "a" finds it too. Null is tested
		' first because ContainsKey throws on a null key.
		If pCode Is Nothing OrElse Not lLookup.ContainsKey(pCode) Then Return Nothing
		Return lLookup(pCode).Description
	End Function

	' Return the enum value associated with the code value passed.
	' Returns nothing if code value is not found.
	Public Shared Function GetByCode(Of TEnum As Structure)(pCode As String) As TEnum?
		Dim lLookup As IDictionary(Of String, CodedValues) = GetCodedValuesByCode(GetType(TEnum))

		If pCode Is Nothing OrElse Not lLookup.ContainsKey(pCode) Then Return Nothing
		' EnumValue holds the boxed member, so passing it through Object unboxes it straight to
		' TEnum.
		Return DirectCast(CObj(lLookup(pCode).EnumValue), TEnum)
	End Function

	' Return the enum value associated with the code value passed.
	' Returns the default enum value if code value is not found.
	Public Shared Function GetByCode(Of TEnum As Structure)(pCode As String, pDefault As TEnum) As TEnum
		Dim lLookup As IDictionary(Of String, CodedValues) = GetCodedValuesByCode(GetType(TEnum))

		If pCode Is Nothing OrElse Not lLookup.ContainsKey(pCode) Then Return pDefault
		Return DirectCast(CObj(lLookup(pCode).EnumValue), TEnum)
	End Function

	' Get the list of all code and their corresponding description.
	Public Shared Function GetCodeDescriptionList(Of TEnum As Structure)(Optional pCategory As String = Nothing, Optional pIncludeHidden As Boolean = False) As IList(Of KeyValuePair(Of String, String))
		Dim lCodeDescriptionPairs As New List(Of KeyValuePair(Of String, String))
		Dim lCodedValues As IDictionary(Of String, CodedValues) = GetCodedValuesByName(GetType(TEnum))
		For Each lCodedValue As CodedValues In lCodedValues.Values
			' Hidden members are dropped unless requested. A category of Nothing keeps every
			' member, while "" keeps only members without a CategoryAttribute, because loading
			' gives those the category "". Category matching is case-sensitive.
			If lCodedValue.Hidden AndAlso Not pIncludeHidden Then Continue For
			If pCategory IsNot Nothing AndAlso Not lCodedValue.Categories.Contains(pCategory) Then Continue For
			lCodeDescriptionPairs.Add(New KeyValuePair(Of String, String)(lCodedValue.Code, lCodedValue.Description))
		Next
		Return lCodeDescriptionPairs
	End Function

	' Get the list of all values and their corresponding description.
	Public Shared Function GetValueDescriptionList(Of TEnum As Structure)(Optional pCategory As String = Nothing, Optional pIncludeHidden As Boolean = False) As IList(Of KeyValuePair(Of TEnum, String))
		Dim lValueDescriptionPairs As New List(Of KeyValuePair(Of TEnum, String))
		Dim lCodedValues As IDictionary(Of String, CodedValues) = GetCodedValuesByName(GetType(TEnum))
		For Each lCodedValue As CodedValues In lCodedValues.Values
			If lCodedValue.Hidden AndAlso Not pIncludeHidden Then Continue For
			If pCategory IsNot Nothing AndAlso Not lCodedValue.Categories.Contains(pCategory) Then Continue For
			lValueDescriptionPairs.Add(New KeyValuePair(Of TEnum, String)(DirectCast(CObj(lCodedValue.EnumValue), TEnum), lCodedValue.Description))
		Next
		Return lValueDescriptionPairs
	End Function

	' Get the list of all values and their corresponding description.
	Public Shared Function GetObjectLabelList(Of TEnum As Structure)(Optional pCategory As String = Nothing, Optional pIncludeHidden As Boolean = False) As IList(Of ObjectLabelPair)
		Dim lObjectLabelPairs As New List(Of ObjectLabelPair)
		Dim lCodedValues As IDictionary(Of String, CodedValues) = GetCodedValuesByName(GetType(TEnum))
		For Each lCodedValue As CodedValues In lCodedValues.Values
			If lCodedValue.Hidden AndAlso Not pIncludeHidden Then Continue For
			If pCategory IsNot Nothing AndAlso Not lCodedValue.Categories.Contains(pCategory) Then Continue For
			' Unlike the other two lists, this one carries the boxed enum member itself rather
			' than its code.
			lObjectLabelPairs.Add(New ObjectLabelPair(lCodedValue.EnumValue, lCodedValue.Description))
		Next
		Return lObjectLabelPairs
	End Function
#End Region

#Region " Private Methods "
	Private Shared Function GetCodedValuesByName(pEnumType As Type) As Dictionary(Of String, CodedValues)
		' One lock guards both caches; LoadCodedValues takes it again on the same thread, which
		' Monitor permits.
		SyncLock _allCodedValuesByName
			If Not _allCodedValuesByName.ContainsKey(pEnumType) Then LoadCodedValues(pEnumType)

			Return _allCodedValuesByName(pEnumType)
		End SyncLock
	End Function

	Private Shared Function GetCodedValuesByCode(pEnumType As Type) As Dictionary(Of String, CodedValues)
		SyncLock _allCodedValuesByName
			If Not _allCodedValuesByName.ContainsKey(pEnumType) Then LoadCodedValues(pEnumType)

			' The name cache serves as the presence test because LoadCodedValues writes both
			' caches together at its end.
			Return _allCodedValuesByCode(pEnumType)
		End SyncLock
	End Function

	''' <summary>
	''' One entry per enum member, shared by both caches of its type, so either lookup reaches the
	''' same object.
	''' </summary>
	Private Class CodedValues
		Public Property EnumValue As [Enum]
		Public Property IntValue As Integer
		Public Property Name As String
		Public Property Code As String
		Public Property Description As String
		Public Property Hidden As Boolean
		Public Property Categories As New List(Of String)
	End Class

	''' <summary>
	''' Keyed by enum type; each inner dictionary maps member name, or code in the second cache, to
	''' its entry.
	''' </summary>
	Private Shared _allCodedValuesByName As New Dictionary(Of Type, Dictionary(Of String, CodedValues))
	Private Shared _allCodedValuesByCode As New Dictionary(Of Type, Dictionary(Of String, CodedValues))

	Private Shared Sub LoadCodedValues(pEnumType As Type)
		If _allCodedValuesByName.ContainsKey(pEnumType) Then Return
		SyncLock _allCodedValuesByName
			' Case-insensitive keys make name lookups, code lookups and the duplicate-code check
			' below all ignore case.
			Dim lCodedValuesByName As New Dictionary(Of String, CodedValues)(StringComparer.OrdinalIgnoreCase)
			Dim lCodedValuesByCode As New Dictionary(Of String, CodedValues)(StringComparer.OrdinalIgnoreCase)

			' The public static fields of an enum are exactly its members; the instance field
			' holding the underlying value is not returned.
			For Each lEnumVal As FieldInfo In pEnumType.GetFields(BindingFlags.[Public] Or BindingFlags.[Static] Or BindingFlags.GetField)
				Dim lCodedValues As New CodedValues
				lCodedValues.EnumValue = DirectCast(lEnumVal.GetValue(Nothing), [Enum])
				' Convert.ToInt32 throws OverflowException for a member whose value does not fit
				' in Integer, for example in a Long enum.
				lCodedValues.IntValue = Convert.ToInt32(lCodedValues.EnumValue)
				lCodedValues.Name = lEnumVal.Name

				Dim lAttribs As Object() = lEnumVal.GetCustomAttributes(GetType(CodedEnumValueAttribute), False)
				If lAttribs IsNot Nothing AndAlso lAttribs.Length > 0 Then
					Dim lCustomAttrib As CodedEnumValueAttribute = DirectCast(lAttribs(0), CodedEnumValueAttribute)
					lCodedValues.Code = lCustomAttrib.Code
					lCodedValues.Description = lCustomAttrib.Description
				End If

				lAttribs = lEnumVal.GetCustomAttributes(GetType(HiddenAttribute), False)
				If lAttribs IsNot Nothing AndAlso lAttribs.Length > 0 Then
					Dim lCustomAttrib As HiddenAttribute = DirectCast(lAttribs(0), HiddenAttribute)
					lCodedValues.Hidden = lCustomAttrib.Hidden
				End If

				lAttribs = lEnumVal.GetCustomAttributes(GetType(CategoryAttribute), False)
				If lAttribs IsNot Nothing AndAlso lAttribs.Length > 0 Then
					Dim lCustomAttrib As CategoryAttribute = DirectCast(lAttribs(0), CategoryAttribute)
					lCodedValues.Categories.AddRange(lCustomAttrib.Categories)
				End If

				' DescriptionAttribute is read only when CodedEnumValueAttribute gave no
				' description, so a member with CodedEnumValue("A") and Description("Active") gets
				' code "A" and description "Active".
				If lCodedValues.Description Is Nothing Then
					lAttribs = lEnumVal.GetCustomAttributes(GetType(DescriptionAttribute), False)
					If lAttribs IsNot Nothing AndAlso lAttribs.Length > 0 Then
						Dim lCustomAttrib As DescriptionAttribute = DirectCast(lAttribs(0), DescriptionAttribute)
						lCodedValues.Description = lCustomAttrib.Description
					End If
				End If

				' A member with no category gets the single category "", and a missing code or
				' description falls back to the member name.
				If lCodedValues.Categories.Count = 0 Then lCodedValues.Categories.Add("")
				If lCodedValues.Code Is Nothing Then lCodedValues.Code = lCodedValues.Name
				If lCodedValues.Description Is Nothing Then lCodedValues.Description = lCodedValues.Name

				' Codes must differ ignoring case, so codes "x" and "X" on two members throw here.
				lCodedValuesByName.Add(lCodedValues.Name, lCodedValues)
				If (lCodedValuesByCode.ContainsKey(lCodedValues.Code)) Then
					Throw New Exception(String.Format("CodedEnum: Duplicate code in {0}, {1} = {2}", pEnumType.Name, lCodedValues.Name, lCodedValues.Code))
				End If
				lCodedValuesByCode.Add(lCodedValues.Code, lCodedValues)
			Next

			' If the loop throws, nothing is stored, so every later request for that enum reloads
			' it and throws again.
			_allCodedValuesByName(pEnumType) = lCodedValuesByName
			_allCodedValuesByCode(pEnumType) = lCodedValuesByCode
		End SyncLock
	End Sub
#End Region

#Region " Attribute Classes "
	<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)>
	Public Class CodedEnumValueAttribute
		Inherits Attribute

		Public Sub New(pCode As String, pDescription As String)
			Code = pCode
			Description = pDescription
		End Sub

		''' <summary>
		''' Description stays Nothing, so loading falls back to DescriptionAttribute and then to the
		''' member name.
		''' </summary>
		Public Sub New(pCode As String)
			Code = pCode
			Description = Nothing
		End Sub

		Public ReadOnly Code As String
		Public ReadOnly Description As String
	End Class

	<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)>
	Public Class CategoryAttribute
		Inherits Attribute

		Public Sub New(pCategory As String)
			Categories = New List(Of String)
			Categories.Add(pCategory)
		End Sub

		''' <summary>
		''' With several categories given as an array, the member appears in the list for any of
		''' them.
		''' </summary>
		Public Sub New(pCategories As String())
			Categories = New List(Of String)
			Categories.AddRange(pCategories)
		End Sub

		Public ReadOnly Categories As List(Of String)
	End Class

	<AttributeUsage(AttributeTargets.Field, AllowMultiple:=False)>
	Public Class HiddenAttribute
		Inherits Attribute

		''' <summary>
		''' Applying the attribute without an argument hides the member; Hidden(False) behaves as if
		''' the attribute were absent.
		''' </summary>
		Public Sub New(Optional pHidden As Boolean = True)
			Hidden = pHidden
		End Sub

		Public ReadOnly Hidden As Boolean
	End Class
#End Region

End Class
