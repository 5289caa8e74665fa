''' <summary>
''' What StandardBaseObject and StandardBaseObjectDict need of an item: its key and a text to show.
''' </summary>
Public Interface IStandardDictionaryObject
    Property UniqueId As Integer
    ReadOnly Property DisplayValue As String
End Interface

Public Interface IStandardDictionaryObject(Of TKey)
    Property UniqueId As TKey
    ReadOnly Property DisplayValue As String
End Interface
