' Attaches an arbitrary payload to the thread's identity. EnsureCustomIdentityOnThread builds the
' payload once from the identity name and installs a new principal. GetPayload then reads that
' payload back from the current thread as the caller's chosen type.
Imports System
Imports System.Threading
Imports System.Security.Principal

<Serializable()>
Public Class CustomIdentity
	Inherits GenericIdentity

	Sub New(pName As String, pPayload As Object)
		MyBase.New(pName)
		_payload = pPayload
	End Sub

	Public ReadOnly Property Payload() As Object
		Get
			Return _payload
		End Get
	End Property

	Public Shared Function GetPayload(Of TPayload)(pGenericIdentity As IIdentity) As TPayload
		Dim lCustomIdentity As CustomIdentity = TryCast(pGenericIdentity, CustomIdentity)
		If lCustomIdentity IsNot Nothing Then Return DirectCast(lCustomIdentity.Payload, TPayload)
		' Any other identity gives TPayload's default value; a payload of a different type makes
		' DirectCast throw.
		Return Nothing
	End Function

	Public Shared Function GetPayload(Of TPayload)() As TPayload
		Return GetPayload(Of TPayload)(Thread.CurrentPrincipal.Identity)
	End Function

	Public Shared Sub EnsureCustomIdentityOnThread(pBuilder As Func(Of String, Object))
		If Thread.CurrentPrincipal Is Nothing OrElse _
				Thread.CurrentPrincipal.Identity Is Nothing Then Exit Sub
		Dim lIdentity As CustomIdentity = TryCast(Thread.CurrentPrincipal.Identity, CustomIdentity)
		If lIdentity Is Nothing Then
			lIdentity = New CustomIdentity(Thread.CurrentPrincipal.Identity.Name, pBuilder.Invoke(Thread.CurrentPrincipal.Identity.Name))
			' Passing Nothing for roles means the new principal reports no roles, whatever the
			' original principal had.
			Thread.CurrentPrincipal = New GenericPrincipal(lIdentity, Nothing)
		End If
	End Sub

	Private _payload As Object

End Class
