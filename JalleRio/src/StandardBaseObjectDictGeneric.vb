''' <summary>
''' Same keyed collection as the Integer version, but the key type comes from the item's
''' StandardBaseObject(Of keyType) UniqueId. Every add goes through Dictionary.Add, so a repeated
''' UniqueId throws.
''' </summary>
<Serializable()>
Public Class StandardBaseObjectDict(Of keyType, itemType As StandardBaseObject(Of keyType))
    Inherits Generic.Dictionary(Of keyType, itemType)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal pList As Generic.IEnumerable(Of itemType))
        MyBase.New()
        ' A Nothing list gives an empty dictionary.
        If pList IsNot Nothing Then Me.Consume(pList)
    End Sub

    Public Function GetCopies() As StandardBaseObjectDict(Of keyType, itemType)
        ' The copies are MemberwiseClone snapshots, so they share any reference-type members with
        ' the originals.
        Return New StandardBaseObjectDict(Of keyType, itemType)(From item In Me.Values
                                                                Select DirectCast(item.CopyObject(), itemType))
    End Function

    Public Shadows Sub Add(ByVal pValue As itemType,
                           ByVal pAddAsClone As Boolean)
        If pAddAsClone Then
            MyBase.Add(pValue.UniqueId, DirectCast(pValue.CopyObject(), itemType))
        Else
            Me.Add(pValue)
        End If
    End Sub

    Public Shadows Sub Add(ByVal pValue As itemType)
        ' If keyType is a reference type and UniqueId is Nothing, Dictionary.Add throws
        ' ArgumentNullException.
        MyBase.Add(pValue.UniqueId, pValue)
    End Sub

    Public Sub Consume(ByVal pList As Generic.IEnumerable(Of itemType))
        For Each item As itemType In pList
            MyBase.Add(item.UniqueId, item)
        Next
    End Sub

End Class
