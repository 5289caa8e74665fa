Imports System.Reflection

''' <summary>
''' Base of a class whose Public Shared ReadOnly fields are its values, each marked with
''' CodedEnum.CodedEnumValue.
''' </summary>
Public MustInherit Class EnumString(Of T)

	''' <summary>
	''' The CodedEnumValue code of the shared field that holds this instance; "" when no field holds
	''' it or the field has no code.
	''' </summary>
	Public ReadOnly Property Code As String
		Get
			For Each lField As FieldInfo In GetType(T).GetFields(BindingFlags.Public Or BindingFlags.Static)
				If lField.GetValue(Nothing) IsNot Me Then Continue For
				Dim lAttrib As CodedEnum.CodedEnumValueAttribute = lField.GetCustomAttribute(Of CodedEnum.CodedEnumValueAttribute)()
				Return If(lAttrib Is Nothing, "", lAttrib.Code)
			Next
			Return ""
		End Get
	End Property

End Class
