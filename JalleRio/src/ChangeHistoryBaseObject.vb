''' <summary>
''' Tracks property-level changes on derived objects by keeping a MemberwiseClone snapshot and
''' comparing each public property against it. SaveCurrentState sets the baseline, so call it before
''' editing; until then GetUpdatedDataElements lists every property with a Nothing before-value. The
''' clone is shallow, so reference-type properties in the snapshot point at the same instances as
''' the live object, and changes made inside those instances compare as equal.
''' </summary>
<Serializable()>
Public MustInherit Class ChangeHistoryBaseObject

    Private _previousState As ChangeHistoryBaseObject

#Region " - Save/Copy Methods"

    Public Sub SaveCurrentState()

        ' The clone also copies the current _previousState reference, so each snapshot still holds
        ' the snapshot taken before it.
        _previousState = Me.CopyObject()

    End Sub

    Public Function GetSavedState() As ChangeHistoryBaseObject

        Return _previousState

    End Function

    Public Function CopyObject() As ChangeHistoryBaseObject

        Return DirectCast(Me.MemberwiseClone(), ChangeHistoryBaseObject)

    End Function

    Public Function GetUpdatedDataElements() As List(Of UpdatedDataElement)

        Dim changedElementList As New List(Of UpdatedDataElement)
        Dim thisPropVal As Object
        Dim previousPropVal As Object

        ' Uses the runtime type, so properties declared on derived classes, such as UniqueId and
        ' DisplayValue, are compared too.
        For Each propInfo As Reflection.PropertyInfo In Me.GetType().GetProperties()

            thisPropVal = propInfo.GetValue(Me, Nothing)

            If _previousState Is Nothing Then
                changedElementList.Add(New UpdatedDataElement(propInfo.Name, Nothing, thisPropVal))
            Else

                previousPropVal = propInfo.GetValue(_previousState, Nothing)

                ' When both values are Nothing, the property counts as unchanged and is skipped.
                If thisPropVal IsNot Nothing OrElse
                   previousPropVal IsNot Nothing Then

                    ' When only one side is Nothing, this test fails and the property is reported
                    ' as changed; when both are set, Equals decides. For example, a boxed 5
                    ' against a boxed 5 is skipped, and types without an Equals override compare
                    ' by reference.
                    If previousPropVal IsNot Nothing AndAlso
                       thisPropVal IsNot Nothing Then
                        If previousPropVal.Equals(thisPropVal) Then Continue For
                    End If

                    changedElementList.Add(New UpdatedDataElement(propInfo.Name, previousPropVal, thisPropVal))

                End If

            End If

        Next

        Return changedElementList

    End Function

    Public Class UpdatedDataElement

        Public Property PropertyName As String
        Public Property Before As Object
        Public Property After As Object

        Friend Sub New(ByVal pPropertyName As String,
                       ByVal pBefore As Object,
                       ByVal pAfter As Object)

            PropertyName = pPropertyName
            Before = pBefore
            After = pAfter

        End Sub

    End Class

#End Region

End Class
