' Maps between file-type values, MIME content types, file extensions and the short codes on the
' enum members. The shared constructor fills four case-insensitive dictionaries once, before any
' shared member runs. Lookups try a primary map first and then an alternate map, so both "jpg" and
' "jpeg" resolve. Reverse lookups read only the primary maps, so each type gives back a single
' canonical extension or content type. A fixed list decides which types count as images.
Imports System.IO

Public Class FileTypes
  Enum eFileType
    <CodedEnum.CodedEnumValue("", "")> Unknown
    <CodedEnum.CodedEnumValue("PNG")> PngImage
    <CodedEnum.CodedEnumValue("JPG")> JpgImage
    <CodedEnum.CodedEnumValue("GIF")> GifImage
    <CodedEnum.CodedEnumValue("TIF")> TifImage
    <CodedEnum.CodedEnumValue("BMP")> BmpImage
    <CodedEnum.CodedEnumValue("PDF")> PdfDocument
    <CodedEnum.CodedEnumValue("DOC")> WordDocument
    <CodedEnum.CodedEnumValue("DOCX")> WordXDocument
    <CodedEnum.CodedEnumValue("XLS")> ExcelDocument
    <CodedEnum.CodedEnumValue("XLSX")> ExcelXDocument
  End Enum

  ''' <summary>
  ''' Primary content types. Keys ignore case, so "IMAGE/PNG" resolves like "image/png". This is the
  ''' only map GetContentType reads.
  ''' </summary>
  Private Shared _contentTypeMap As New Dictionary(Of String, eFileType)(StringComparer.OrdinalIgnoreCase)
  ''' <summary>
  ''' Older content types that are accepted on lookup but never returned by GetContentType.
  ''' </summary>
  Private Shared _altContentTypeMap As New Dictionary(Of String, eFileType)(StringComparer.OrdinalIgnoreCase)

  Private Shared _extensionMap As New Dictionary(Of String, eFileType)(StringComparer.OrdinalIgnoreCase)
  ''' <summary>
  ''' Extra spellings such as "jpeg" and "tiff" that are accepted on lookup; GetExtension never
  ''' returns them.
  ''' </summary>
  Private Shared _altExtensionMap As New Dictionary(Of String, eFileType)(StringComparer.OrdinalIgnoreCase)

  ''' <summary>
  ''' Types that IsImage accepts; the PDF and Office types are left out.
  ''' </summary>
  Private Shared _images As IEnumerable(Of eFileType) = New eFileType() {
    eFileType.BmpImage,
    eFileType.GifImage,
    eFileType.JpgImage,
    eFileType.PngImage,
    eFileType.TifImage
  }

  ''' <summary>
  ''' Dictionary.Add throws on a repeated key, so each key may appear only once within a map.
  ''' </summary>
  Shared Sub New()
    _contentTypeMap.Add("image/png", eFileType.PngImage)
    _contentTypeMap.Add("image/jpeg", eFileType.JpgImage)
    _contentTypeMap.Add("image/gif", eFileType.GifImage)
    _contentTypeMap.Add("image/tiff", eFileType.TifImage)
    _contentTypeMap.Add("image/bmp", eFileType.BmpImage)
    _contentTypeMap.Add("application/pdf", eFileType.PdfDocument)
    _contentTypeMap.Add("application/msword", eFileType.WordDocument)
    _contentTypeMap.Add("application/vnd.openxmlformats-officedocument.wordprocessingml.document", eFileType.WordXDocument)
    _contentTypeMap.Add("application/vnd.ms-excel", eFileType.ExcelDocument)
    _contentTypeMap.Add("application/vnd.openxmlformats-officedocument.spreadsheetml.sheet", eFileType.ExcelXDocument)

    _altContentTypeMap.Add("image/pjpeg", eFileType.JpgImage)
    _altContentTypeMap.Add("image/x-png", eFileType.PngImage)

    _extensionMap.Add("gif", eFileType.GifImage)
    _extensionMap.Add("jpg", eFileType.JpgImage)
    _extensionMap.Add("png", eFileType.PngImage)
    _extensionMap.Add("tif", eFileType.TifImage)
    _extensionMap.Add("bmp", eFileType.BmpImage)

    _extensionMap.Add("pdf", eFileType.PdfDocument)
    _extensionMap.Add("doc", eFileType.WordDocument)
    _extensionMap.Add("docx", eFileType.WordXDocument)
    _extensionMap.Add("xls", eFileType.ExcelDocument)
    _extensionMap.Add("xlsx", eFileType.ExcelXDocument)

    _altExtensionMap.Add("jpeg", eFileType.JpgImage)
    _altExtensionMap.Add("tiff", eFileType.TifImage)
  End Sub

  Public Shared Function GetCode(ByVal pFileType As eFileType) As String
    Return CodedEnum.GetCode(pFileType)
  End Function

  Public Shared Function GetByCode(pFileTypeCode As String) As eFileType
    Return CodedEnum.GetByCode(Of eFileType)(pFileTypeCode, FileTypes.eFileType.Unknown)
  End Function

  ''' <summary>
  ''' Example: "photo.JPEG" gives ".JPEG" from GetExtension, trimmed to "JPEG"; it is missing from
  ''' the primary map and found in the alternate one, giving JpgImage. Input without a dot is
  ''' treated as a bare extension, so "pdf" gives PdfDocument. A name ending in a dot yields "" and
  ''' therefore Unknown.
  ''' </summary>
  Public Shared Function GetByFileExtension(pFilename As String) As eFileType
    Dim ext As String = pFilename

    If pFilename.Contains(".") Then
      ext = Path.GetExtension(pFilename).TrimStart("."c)
    End If

    If _extensionMap.ContainsKey(ext) Then
      Return _extensionMap(ext)
    ElseIf _altExtensionMap.ContainsKey(ext) Then
      Return _altExtensionMap(ext)
    End If

    Return FileTypes.eFileType.Unknown
  End Function

  Public Shared Function GetExtension(pFileType As eFileType) As String
    ' Each type has at most one key in the primary map. JpgImage therefore gives "jpg", and
    ' Unknown has no entry, so it gives Nothing.
    Return (From c In _extensionMap Where c.Value = pFileType Select c.Key).FirstOrDefault()
  End Function


  ''' <summary>
  ''' Dictionary.ContainsKey throws on a Nothing key, so callers must pass a string.
  ''' </summary>
  Public Shared Function GetByContentType(pContentType As String) As eFileType
    If _contentTypeMap.ContainsKey(pContentType) Then
      Return _contentTypeMap(pContentType)
    ElseIf _altContentTypeMap.ContainsKey(pContentType) Then
      Return _altContentTypeMap(pContentType)
    End If
    Return FileTypes.eFileType.Unknown
  End Function

  Public Shared Function GetContentType(pFileType As eFileType) As String
    ' Only primary keys are returned, so JpgImage gives "image/jpeg", never "image/pjpeg"; Unknown
    ' gives Nothing.
    Return (From c In _contentTypeMap Where c.Value = pFileType Select c.Key).FirstOrDefault()
  End Function

  Public Shared Function IsImage(pFileType As eFileType) As Boolean
    Return _images.Contains(pFileType)
  End Function


End Class
