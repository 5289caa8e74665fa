''' <summary>
''' Generic-key counterpart of StandardBaseObject, adding change tracking through
''' ChangeHistoryBaseObject. DisplayValue falls back to exToString unless overridden.
''' </summary>
<Serializable()>
Public MustInherit Class StandardBaseObject(Of TKey)
    Inherits ChangeHistoryBaseObject
    Implements IStandardDictionaryObject(Of TKey)

    Public MustOverride Property UniqueId As TKey _
        Implements IStandardDictionaryObject(Of TKey).UniqueId

    Public Overridable ReadOnly Property DisplayValue As String _
        Implements IStandardDictionaryObject(Of TKey).DisplayValue

        Get
            Return Me.exToString()
        End Get

    End Property

End Class
''' <summary>
''' Fixes the key type to Integer for items that need no other key.
''' </summary>
Public MustInherit Class IntKeyBaseObject
    Inherits StandardBaseObject(Of Integer)
End Class
