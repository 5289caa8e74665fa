''' <summary>
''' Dictionary whose key is always taken from each item's UniqueId, so callers add items rather than
''' key/value pairs. Each add path ends in Dictionary.Add, which throws on a duplicate UniqueId.
''' </summary>
<Serializable()>
Public Class StandardBaseObjectDict(Of itemType As StandardBaseObject)
    Inherits Generic.Dictionary(Of Integer, itemType)

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal pList As Generic.IEnumerable(Of itemType))
        MyBase.New()
        ' A Nothing list leaves the dictionary empty instead of failing.
        If pList IsNot Nothing Then Me.Consume(pList)
    End Sub

    Public Function GetCopies() As StandardBaseObjectDict(Of itemType)
        ' Builds a new dictionary of shallow clones, so editing a copy's fields does not touch the
        ' originals.
        Return New StandardBaseObjectDict(Of itemType)(From item In Me.Values
                                                       Select DirectCast(item.CopyObject(), itemType))
    End Function

    ''' <summary>
    ''' Shadows hides the base Add only when the caller holds this type; through a Dictionary
    ''' reference the key/value Add is still reachable.
    ''' </summary>
    Public Shadows Sub Add(ByVal pValue As itemType,
                           ByVal pAddAsClone As Boolean)
        If pAddAsClone Then
            MyBase.Add(pValue.UniqueId, DirectCast(pValue.CopyObject(), itemType))
        Else
            Me.Add(pValue)
        End If
    End Sub

    Public Shadows Sub Add(ByVal pValue As itemType)
        MyBase.Add(pValue.UniqueId, pValue)
    End Sub

    Public Sub Consume(ByVal pList As Generic.IEnumerable(Of itemType))
        For Each item As itemType In pList
            MyBase.Add(item.UniqueId, item)
        Next
    End Sub

End Class
