''' <summary>
''' Base for change-tracked items with an Integer UniqueId. DisplayValue falls back to exToString
''' unless a derived class overrides it.
''' </summary>
<Serializable()>
Public MustInherit Class StandardBaseObject
    Inherits ChangeHistoryBaseObject
    Implements IStandardDictionaryObject

    Public MustOverride Property UniqueId As Integer _
        Implements IStandardDictionaryObject.UniqueId

    Public Overridable ReadOnly Property DisplayValue As String _
        Implements IStandardDictionaryObject.DisplayValue

        Get
            Return Me.exToString()
        End Get
    End Property

End Class
