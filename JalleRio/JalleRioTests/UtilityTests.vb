Imports System.IO
Imports System.Threading
Imports JalleRio
Imports Xunit

Public Class UtilityTests

  <Fact>
  Sub ChangeType_HandlesNullableAndText()
    ' Nothing stays Nothing for a nullable target, and text converts to the underlying Integer.
    Assert.Null(Utilities.ChangeType(Nothing, GetType(Integer?)))
    Assert.Equal(7, Utilities.ChangeType("7", GetType(Integer?)))
    Assert.Equal(0.5, Utilities.ChangeType("0.5", GetType(Double)))
    Dim lObject As New Object()
    ' A value already of the target type comes back as the same instance.
    Assert.Same(lObject, Utilities.ChangeType(lObject, GetType(Object)))
    ' Text that isn't a number throws FormatException rather than giving a default.
    Assert.Throws(Of FormatException)(Sub() Utilities.ChangeType("x", GetType(Integer)))
  End Sub

  <Fact>
  Sub TextFilters_KeepOnlyTheirCharacters()
    ' Alphanumeric keeps letters and digits, NumbersOnly keeps digits, and CharsOnly keeps
    ' letters. Nothing comes back as Nothing.
    Assert.Equal("a1b2", "a-1 b!2".exToAlphaNumeric())
    Assert.Equal("12", "a-1 b!2".exToNumbersOnly())
    Assert.Equal("ab", Utilities.CharsOnly("a-1 b!2"))
    Assert.Null(CType(Nothing, String).exToCharsOnly())
  End Sub

  <Fact>
  Sub StringExtensions_BlankAndShortening()
    ' Whitespace-only text and Nothing both become "".
    Assert.Equal("", "  ".exToString())
    Assert.Equal("", ExtensionMethods.exToString(CObj(Nothing)))
    ' The ellipsis is added after the three kept characters.
    Assert.Equal("abc...", "abcdef".exFirstChars(3, pAddEllipsis:=True))
    ' With 4 as the second argument, only "ef" comes back, fewer than the 3 asked for, and no
    ' error is raised.
    Assert.Equal("ef", "abcdef".exFirstChars(3, 4))
    Assert.Equal("", CType(Nothing, String).exFirstChars(3))
    Dim lDict As New Dictionary(Of String, String) From {{"k", "v"}}
    Assert.Equal("v", lDict.exValueOrDefault("k"))
    ' A missing key gives "" for String values and 0 for Integer values, not Nothing.
    Assert.Equal("", lDict.exValueOrDefault("x"))
    Assert.Equal(0, New Dictionary(Of String, Integer)().exValueOrDefault("x"))
  End Sub

  <Fact>
  Sub DictionaryMerge_FollowsDuplicateStyle()
    Dim lFirst As New Dictionary(Of String, Integer) From {{"a", 1}, {"b", 2}}
    Dim lSecond As New Dictionary(Of String, Integer) From {{"b", 3}, {"c", 4}}
    ' exMerge returns a merged dictionary. IgnoreDups keeps the first one's 2, OverwriteDups takes
    ' the second one's 3, and ThrowError throws on "b".
    Assert.Equal(2, lFirst.exMerge(lSecond, ExtensionMethods.eDupMergeStyle.IgnoreDups)("b"))
    Assert.Equal(3, lFirst.exMerge(lSecond, ExtensionMethods.eDupMergeStyle.OverwriteDups)("b"))
    Assert.Throws(Of Exception)(Sub() lFirst.exMerge(lSecond, ExtensionMethods.eDupMergeStyle.ThrowError))
    ' The absence of "c" afterwards shows exMerge left lFirst unchanged. exConsume adds into
    ' lFirst, and "b" with the same value 2 does not throw under ThrowError.
    lFirst.exConsume(New Dictionary(Of String, Integer) From {{"b", 2}, {"d", 5}}, ExtensionMethods.eDupMergeStyle.ThrowError)
    Assert.Equal({"a", "b", "d"}, lFirst.Keys)
  End Sub

  <Fact>
  Sub DateExtensions_WeekdaysMonthsAndDays()
    Dim lFriday As New Date(2024, 5, 3, 10, 30, 0)
    ' A Friday plus one weekday is the next Monday, keeping the time. From a Saturday at midnight,
    ' the result is Monday at midnight. Going back one weekday from Monday gives the Friday.
    Assert.Equal(New Date(2024, 5, 6, 10, 30, 0), lFriday.exAddWeekdays(1))
    Assert.Equal(New Date(2024, 5, 6), New Date(2024, 5, 4).exAddWeekdays(1))
    Assert.Equal(lFriday, lFriday.AddDays(3).exAddWeekdays(-1))
    Assert.Equal(New Date(2024, 5, 3, 8, 15, 0), lFriday.exSetTime(8, 15))
    ' The first day keeps no time of day, and a leap-year February ends on the 29th.
    Assert.Equal(New Date(2024, 5, 1), lFriday.exFirstDayOfMonth())
    Assert.Equal(New Date(2024, 2, 29), New Date(2024, 2, 10).exLastDayOfMonth())
    ' Asking from a Friday for the prior or next Friday moves a full week, never the same day.
    Assert.Equal(New Date(2024, 4, 29), lFriday.exGetPriorDay(DayOfWeek.Monday))
    Assert.Equal(New Date(2024, 4, 26), lFriday.exGetPriorDay(DayOfWeek.Friday))
    Assert.Equal(New Date(2024, 5, 10), lFriday.exGetNextDay(DayOfWeek.Friday))
    ' The True argument gives the end of that Monday: 9,999,000 ticks of 100 ns is 0.9999 s after
    ' 23:59:59.
    Assert.Equal(New Date(2024, 5, 6, 23, 59, 59).AddTicks(9999000), lFriday.exGetNextDay(DayOfWeek.Monday, True))
    Assert.Equal("", CType(Nothing, Date?).exToString())
  End Sub

  <Theory>
  <InlineData(0.5, "less than a minute ago")>
  <InlineData(3, "a few minutes ago")>
  <InlineData(10, "10 minutes ago")>
  <InlineData(90, "more than an hour ago")>
  <InlineData(300, "5 hours ago")>
  <InlineData(4320, "3 days ago")>
  Sub RelativeDateString_NamesTheGap(pMinutesAgo As Double, pExpected As String)
    ' Thresholds: 0.5 minutes is under a minute, 3 is a few minutes, and 10 is counted. 90 is over
    ' an hour, 300 minutes is 5 hours, and 4,320 minutes is 3 days (4,320 / 1,440). The local and
    ' UTC forms must agree.
    Assert.Equal(pExpected, Date.Now.AddMinutes(-pMinutesAgo).exToRelativeDateString())
    Assert.Equal(pExpected, Date.UtcNow.AddMinutes(-pMinutesAgo).exToRelativeDateStringUtc())
  End Sub

  <Fact>
  Sub SetAndTypeExtensions()
    ' exContainsSame ignores order and duplicates. exContainsOnly fails because 2 is not in {3,
    ' 1}.
    Assert.True({1, 1, 2}.exContainsSame({2, 1}))
    Assert.False({1, 2, 3}.exContainsOnly({3, 1}))
    ' Nullable Integer and String count as scalar, and Object does not. The natural type unwraps
    ' the nullable.
    Assert.True(GetType(Integer?).exIsScalarType() AndAlso GetType(String).exIsScalarType())
    Assert.False(GetType(Object).exIsScalarType())
    Assert.Equal(GetType(Integer), GetType(Integer?).exGetNaturalType())
  End Sub

  <Fact>
  Sub TempDirectory_GivesFreshNamesAndCleansUp()
    Dim lPath As String
    ' Nothing as the first argument places the folder under the system temp path, named by the
    ' second argument.
    Using lTemp As New TempDirectory(Nothing, "JalleRioTests." & Guid.NewGuid().ToString("N"))
      lPath = lTemp.Path
      Assert.StartsWith(Path.GetTempPath(), lPath)
      Dim lFirst As String = lTemp.GetTempFilename("PrintHtml", ".htm")
      ' Names are numbered from 1, and the next call gives 2. The extension works with or without
      ' its dot.
      Assert.Equal(Path.Combine(lPath, "PrintHtml1.htm"), lFirst)
      File.WriteAllText(lFirst, "x")
      Assert.Equal(Path.Combine(lPath, "PrintHtml2.htm"), lTemp.GetTempFilename("PrintHtml", "htm"))
      Directory.CreateDirectory(Path.Combine(lPath, "sub"))
      ' The file and the subfolder make it non-empty. DeleteContents empties it but keeps the
      ' folder, which Dispose then removes.
      Assert.False(lTemp.IsEmpty)
      lTemp.DeleteContents()
      Assert.True(lTemp.IsEmpty)
    End Using
    Assert.False(Directory.Exists(lPath))
  End Sub

  <Fact>
  Sub DelayDo_RunsLaterOnAnotherThread()
    Dim lDone As New ManualResetEventSlim()
    Dim lThreadId As Integer = 0
    Dim lWatch As Stopwatch = Stopwatch.StartNew()
    JalleRio.Threading.DelayDo(Sub()
                                 lThreadId = Thread.CurrentThread.ManagedThreadId
                                 lDone.Set()
                               End Sub, TimeSpan.FromMilliseconds(300))
    ' DelayDo returns before the action runs. The action runs after about 300 ms on another
    ' thread, and the 250 ms lower bound allows for timer resolution.
    Assert.False(lDone.IsSet)
    Assert.True(lDone.Wait(5000))
    Assert.InRange(lWatch.ElapsedMilliseconds, 250, 5000)
    Assert.NotEqual(Thread.CurrentThread.ManagedThreadId, lThreadId)
  End Sub

End Class
