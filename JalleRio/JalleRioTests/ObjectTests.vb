Imports System.ComponentModel
Imports System.IO
Imports System.Security.Principal
Imports System.Threading
Imports System.Xml.Serialization
Imports JalleRio
Imports Xunit
Imports eStatus = JalleRio.DetailedResponse.eStatusType

Public Class ObjectTests

  <Fact>
  Sub GetArguments_ReadsKeysValuesAndFlags()
    ' Trace: "--name=Bob" sets name. "-v" is followed by a prefixed argument, so it becomes a flag
    ' with "true". "/file" takes the quoted argument after it, with the quotes removed. The later
    ' "-name:Other" does not replace Bob. "stray" has no key and is dropped. "-at" takes "12:30"
    ' whole, although it holds a colon. "-last" ends the list and becomes a flag, giving six keys.
    Dim lArgs As Dictionary(Of String, String) = CommandLine.GetArguments(
      {"--name=Bob", "-v", "/file", "'my file.txt'", "-name:Other", "stray", "-mode:""fast""", "-at", "12:30", "-last"})
    Assert.Equal("Bob", lArgs("name"))
    Assert.Equal("true", lArgs("v"))
    Assert.Equal("my file.txt", lArgs("file"))
    Assert.Equal("fast", lArgs("mode"))
    Assert.Equal("12:30", lArgs("at"))
    Assert.Equal("true", lArgs("last"))
    Assert.Equal(6, lArgs.Count)
  End Sub

  <Fact>
  Sub EnsureCustomIdentity_AttachesPayloadOnce()
    ' The thread principal is shared state, so the old one is put back in Finally.
    Dim lOld As IPrincipal = Thread.CurrentPrincipal
    Try
      ' A plain GenericPrincipal carries no payload yet, so GetPayload gives Nothing.
      Thread.CurrentPrincipal = New GenericPrincipal(New GenericIdentity("bob"), Nothing)
      Assert.Null(CustomIdentity.GetPayload(Of String)())
      Dim lCalls As Integer = 0
      Dim lBuilder As Func(Of String, Object) = Function(pName)
                                                   lCalls += 1
                                                   Return pName & "-data"
                                                 End Function
      ' Although called twice, the builder is expected to run only once, and the identity keeps
      ' the original name.
      CustomIdentity.EnsureCustomIdentityOnThread(lBuilder)
      CustomIdentity.EnsureCustomIdentityOnThread(lBuilder)
      Assert.Equal(1, lCalls)
      Assert.Equal("bob", Thread.CurrentPrincipal.Identity.Name)
      Assert.Equal("bob-data", CustomIdentity.GetPayload(Of String)())
      ' The payload is cast, not converted, so asking for an Integer when a String was stored
      ' throws.
      Assert.Throws(Of InvalidCastException)(Sub() CustomIdentity.GetPayload(Of Integer)())
    Finally
      Thread.CurrentPrincipal = lOld
    End Try
  End Sub

  <Fact>
  Sub DetailedResponse_MessagesOnlyRaiseStatus()
    ' Messages only raise the status: Ok becomes Warning, and a later Ok message leaves Warning in
    ' place.
    Dim lResponse As New DetailedResponse(eStatus.Ok, "started")
    lResponse.AddMessage("careful", eStatus.Warning)
    lResponse.AddMessage("fine", eStatus.Ok)
    Assert.Equal(eStatus.Warning, lResponse.Status)
    ' The True argument puts this message at the front of the list, as the expected order shows.
    lResponse.AddMessage("broken", eStatus.Error, True)
    Assert.Equal({"broken", "started", "careful", "fine"}, lResponse.Messages)
    ' ToString starts with the status name and a blank line, then each message on its own CRLF
    ' line.
    Assert.StartsWith("Error" & vbCrLf & vbCrLf & "broken" & vbCrLf & "started", lResponse.ToString())
    ' SetStatus can lower the status, which AddMessage never does.
    lResponse.SetStatus(eStatus.Ok)
    Assert.Equal(eStatus.Ok, lResponse.Status)
  End Sub

  <Fact>
  Sub DetailedResponse_ConsumeTakesStatusAndIndentsUnderHeader()
    Dim lResponse As New DetailedResponse(eStatus.Error, "mine")
    Dim lInner As New DetailedResponse(Of Integer)(eStatus.Warning, "a")
    lInner.AddMessage("b")
    ' Consuming takes the inner status, so Error drops to Warning. The header line is added, and
    ' each inner message follows it with " - " in front.
    lResponse.Consume(lInner, "Inner:")
    ' An empty response and a NotSet one both leave the status at Warning. Without a header, "c"
    ' is added without the " - " prefix.
    lResponse.Consume(New DetailedResponse())
    lResponse.Consume(New DetailedResponse(eStatus.NotSet, "c"))
    Assert.Equal(eStatus.Warning, lResponse.Status)
    Assert.Equal({"mine", "Inner:", " - a", " - b", "c"}, lResponse.Messages)
  End Sub

  <Fact>
  Sub DetailedResponse_XmlRoundTripKeepsStatusAndMessage()
    Dim lSerializer As New XmlSerializer(GetType(DetailedResponse))
    Dim lXml As New StringWriter()
    ' The status is written as its enum name in a Status element.
    lSerializer.Serialize(lXml, New DetailedResponse(eStatus.Warning, "low paper"))
    Assert.Contains("<Status>Warning</Status>", lXml.ToString())
    Dim lBack As DetailedResponse = CType(lSerializer.Deserialize(New StringReader(lXml.ToString())), DetailedResponse)
    Assert.Equal(eStatus.Warning, lBack.Status)
    Assert.Equal({"low paper"}, lBack.Messages)

    ' As a member, it leaves the elements after it to its parent.
    Dim lHolderSerializer As New XmlSerializer(GetType(ResponseHolder))
    lXml = New StringWriter()
    lHolderSerializer.Serialize(lXml, New ResponseHolder With {.Response = New DetailedResponse(eStatus.Error, "jam"), .Printer = "Receipt"})
    Dim lHolder As ResponseHolder = CType(lHolderSerializer.Deserialize(New StringReader(lXml.ToString())), ResponseHolder)
    Assert.Equal({"jam"}, lHolder.Response.Messages)
    Assert.Equal("Receipt", lHolder.Printer)
  End Sub

  <Fact>
  Sub CreateImageFromText_GivesPngWithDarkText()
    ' The first four bytes are compared with a fixed signature, then the image is read back. It
    ' must be wider than tall, more than 10 pixels high, and have at least one pixel whose red
    ' channel is below 128.
    Dim lBytes As Byte() = JalleRio.Drawing.CreateImageFromText("Receipt 42", "DejaVu Sans", 14)
    Assert.Equal(New Byte() {&H89, &H50, &H4E, &H47}, lBytes.Take(4))
    Using lImage As New System.Drawing.Bitmap(New MemoryStream(lBytes))
      Assert.True(lImage.Width > lImage.Height AndAlso lImage.Height > 10)
      Assert.Contains(True, From x In Enumerable.Range(0, lImage.Width), y In Enumerable.Range(0, lImage.Height)
                            Select lImage.GetPixel(x, y).R < 128)
    End Using
  End Sub

  ''' <summary>
  ''' Item takes an Integer key and Keyed takes a String key, each by overriding UniqueId from its
  ''' base.
  ''' </summary>
  <Serializable>
  Public Class Item
    Inherits StandardBaseObject
    Public Overrides Property UniqueId As Integer
    Public Property Name As String
    Public Property Note As String
  End Class

  Public Class Keyed
    Inherits StandardBaseObject(Of String)
    Public Overrides Property UniqueId As String
  End Class

  <Fact>
  Sub GetUpdatedDataElements_ListsChangesSinceSavedState()
    Dim lItem As New Item With {.UniqueId = 1, .Name = "A"}
    ' With no saved state yet, Name shows as changed from Nothing to "A".
    Assert.Contains(lItem.GetUpdatedDataElements(), Function(e) e.PropertyName = "Name" AndAlso e.Before Is Nothing AndAlso "A".Equals(e.After))
    lItem.SaveCurrentState()
    lItem.Name = "B"
    lItem.Note = "n"
    ' After SaveCurrentState, only changes made since then count. Note's Nothing before-value
    ' prints as empty in "Note::n", and sorting by name fixes the order for the comparison.
    Assert.Equal({"Name:A:B", "Note::n"}, From e In lItem.GetUpdatedDataElements() Order By e.PropertyName Select $"{e.PropertyName}:{e.Before}:{e.After}")
    ' The saved state is a separate Item that still holds "A".
    Assert.Equal("A", CType(lItem.GetSavedState(), Item).Name)
  End Sub

  <Fact>
  Sub StandardBaseObjectDict_KeysByIdAddsClonesAndCopies()
    Dim lA As New Item With {.UniqueId = 1, .Name = "A"}
    ' Keys come from UniqueId, and the values are the same instances, not copies.
    Dim lDict As StandardBaseObjectDict(Of Item) = {lA}.exToBaseObjectDict()
    Assert.Same(lA, lDict(1))
    ' Id 3 goes in before the duplicate Id 1 throws, and it stays, as the next line checks.
    Assert.Throws(Of ArgumentException)(Sub() lDict.Consume({New Item With {.UniqueId = 3}, New Item With {.UniqueId = 1}}))
    Assert.True(lDict.ContainsKey(3))
    Dim lB As New Item With {.UniqueId = 4}
    ' Passing True stores a clone rather than the given object.
    lDict.Add(lB, True)
    Assert.NotSame(lB, lDict(4))
    ' GetCopies gives a new dictionary with the same keys and copied values whose fields match the
    ' originals.
    Dim lCopies As StandardBaseObjectDict(Of Item) = lDict.GetCopies()
    Assert.Equal({1, 3, 4}, lCopies.Keys.OrderBy(Function(k) k))
    Assert.NotSame(lA, lCopies(1))
    Assert.Equal("A", lCopies(1).Name)
    ' exId reads UniqueId, for Integer and String keys alike.
    Assert.Equal(4, lB.exId())

    Dim lX As New Keyed With {.UniqueId = "x"}
    Dim lKeyed As New StandardBaseObjectDict(Of String, Keyed)({lX})
    lKeyed.Add(New Keyed With {.UniqueId = "y"}, True)
    Assert.Same(lX, lKeyed("x"))
    Assert.NotSame(lX, lKeyed.GetCopies()("x"))
    Assert.Equal("x", lX.exId())
  End Sub

  <Fact>
  Sub LabelPairs_FindByCodeOrId()
    ' The lists mix pairs with a plain string, which the lookups skip.
    Dim lCodes As New ArrayList From {"junk", New CodeLabelPair("a", "Apple"), New CodeLabelPair("b", "Banana")}
    Assert.Equal("Banana", CodeLabelPair.FindInList(lCodes, "b").ToString())
    ' Code matching is case-sensitive. A miss gives a pair whose Code is Nothing, not Nothing
    ' itself, which is why .Code can be read.
    Assert.Null(CodeLabelPair.FindInList(lCodes, "B").Code)
    Assert.Null(CodeLabelPair.GetCode("junk"))
    Dim lFirst As New IdLabelPair(2, "Two")
    Dim lIds As New ArrayList From {"junk", New IdLabelPair(1, "One"), lFirst, New IdLabelPair(2, "Deux")}
    ' With two pairs of Id 2, the first one in the list wins.
    Assert.Same(lFirst, IdLabelPair.FindInList(lIds, 2))
    Assert.Null(IdLabelPair.FindInList(lIds, Nothing))
    Assert.Null(IdLabelPair.GetId("junk"))
  End Sub

  ''' <summary>
  ''' Red has a code, a description and a category. Blue's description comes from the Description
  ''' attribute. Green is hidden and has no code, so its name serves as its code.
  ''' </summary>
  Public Enum eColor
    <CodedEnum.CodedEnumValue("R", "Red colour"), CodedEnum.Category("warm")> Red
    <CodedEnum.CodedEnumValue("B"), Description("Blue colour")> Blue
    <CodedEnum.Hidden> Green
  End Enum

  ''' <summary>
  ''' One's code "x" clashes with X's name-as-code under case-insensitive matching, so GetCode
  ''' throws for this enum.
  ''' </summary>
  Public Enum eDuplicate
    <CodedEnum.CodedEnumValue("x")> One
    X
  End Enum

  <Fact>
  Sub CodedEnum_MapsCodesAndDescriptions()
    Assert.Equal("R", eColor.Red.exCode())
    Assert.Equal("Blue colour", eColor.Blue.exDescription())
    Assert.Equal("Green", CodedEnum.GetCode(eColor.Green))
    ' Code lookups ignore case. An unknown code gives Nothing, or the given default when one is
    ' passed.
    Assert.Equal(eColor.Red, CodedEnum.GetByCode(Of eColor)("r"))
    Assert.Null(CodedEnum.GetByCode(Of eColor)("zz"))
    Assert.Equal(eColor.Blue, CodedEnum.GetByCode("zz", eColor.Blue))
    Assert.Equal("Blue colour", CodedEnum.GetDescription(Of eColor)("b"))
    ' The code list leaves out hidden Green, while pIncludeHidden brings the value list to all 3.
    Assert.Equal({"R", "B"}, From p In CodedEnum.GetCodeDescriptionList(Of eColor)() Select p.Key)
    Assert.Equal(3, CodedEnum.GetValueDescriptionList(Of eColor)(pIncludeHidden:=True).Count)
    Assert.Equal(eColor.Red, Assert.Single(CodedEnum.GetValueDescriptionList(Of eColor)("warm")).Key)
    ' An empty category matches only members without a category. Red is "warm" and Green is
    ' hidden, which leaves Blue.
    Assert.Equal({"Blue colour"}, From p In CodedEnum.GetObjectLabelList(Of eColor)("") Select p.Label)
    Assert.Throws(Of Exception)(Sub() CodedEnum.GetCode(eDuplicate.One))
  End Sub

  Public Class Shade
    Inherits EnumString(Of Shade)
    ''' <summary>
    ''' Dark's code comes from its attribute. Plain, an instance not held in a field, and Nothing
    ''' all give "", whereas enum members fall back to their name.
    ''' </summary>
    <CodedEnum.CodedEnumValue("DK")> Public Shared ReadOnly Dark As New Shade()
    Public Shared ReadOnly Plain As New Shade()
  End Class

  <Fact>
  Sub EnumString_ToCodeGivesTheFieldsCode()
    Assert.Equal("DK", Shade.Dark.exToCode())
    Assert.Equal("", Shade.Plain.exToCode())
    Assert.Equal("", New Shade().exToCode())
    Assert.Equal("", CType(Nothing, Shade).exToCode())
  End Sub

  <Fact>
  Sub FileTypes_MapExtensionsContentTypesAndCodes()
    ' Lookup accepts a file name or a bare extension and ignores case, and "jpeg" maps to the Jpg
    ' type. A name ending in a dot gives Unknown.
    Assert.Equal(FileTypes.eFileType.PdfDocument, FileTypes.GetByFileExtension("report.PDF"))
    Assert.Equal(FileTypes.eFileType.PdfDocument, FileTypes.GetByFileExtension("pdf"))
    Assert.Equal(FileTypes.eFileType.JpgImage, FileTypes.GetByFileExtension("photo.jpeg"))
    Assert.Equal(FileTypes.eFileType.Unknown, FileTypes.GetByFileExtension("notes."))
    Assert.Equal("jpg", FileTypes.GetExtension(FileTypes.eFileType.JpgImage))
    Assert.Null(FileTypes.GetExtension(FileTypes.eFileType.Unknown))
    ' The "x-png" alias is recognised, but a content type with parameters is not trimmed, so it
    ' gives Unknown.
    Assert.Equal(FileTypes.eFileType.PngImage, FileTypes.GetByContentType("image/x-png"))
    Assert.Equal(FileTypes.eFileType.Unknown, FileTypes.GetByContentType("application/pdf; q=1"))
    Assert.Equal("application/pdf", FileTypes.GetContentType(FileTypes.eFileType.PdfDocument))
    ' Codes come back upper-case and are looked up ignoring case.
    Assert.Equal("PNG", FileTypes.GetCode(FileTypes.eFileType.PngImage))
    Assert.Equal(FileTypes.eFileType.ExcelXDocument, FileTypes.GetByCode("xlsx"))
    Assert.True(FileTypes.IsImage(FileTypes.eFileType.TifImage))
  End Sub

End Class

''' <summary>
''' Printer follows Response, so the round trip shows that reading a nested DetailedResponse leaves
''' the next element for the holder.
''' </summary>
Public Class ResponseHolder
  Public Property Response As DetailedResponse
  Public Property Printer As String
End Class
