Imports System.Globalization
Imports System.Runtime.CompilerServices


Public Module ExtensionMethods
#Region "Enums"
  Enum eDupMergeStyle
    ThrowError 'If set to ThrowError, then dups will thrown exception if values don't match
    IgnoreDups 'If set to IgnoreDups, then dups will be ignored (first value win)
    OverwriteDups 'If set to OverwriteDups, then dups will be resolved by taking value from 2nd dict (last value win)
  End Enum
#End Region

#Region "String Extensions"

  <Extension()>
  Function exToString(pItem As Object) As String
    ' Whitespace-only text becomes "", but other text is returned untrimmed.
    Return If(pItem Is Nothing OrElse String.IsNullOrWhiteSpace(pItem.ToString), "", pItem.ToString)
  End Function

  <Extension()>
  Function exIsScalarType(pType As Type) As Boolean
    ' Every structure, including Nullable, counts as scalar. String is the only reference type
    ' that does.
    If pType.IsValueType Then
      Return True
    ElseIf pType Is GetType(String) Then
      Return True
    Else
      Return False
    End If
  End Function

  <Extension()>
  Function exIsNullableType(pType As Type) As Boolean
    Return pType.IsGenericType AndAlso pType.GetGenericTypeDefinition Is GetType(Nullable(Of ))
  End Function

  <Extension()>
  Function exGetNaturalType(pType As Type) As Type
    If exIsNullableType(pType) Then
      Return Nullable.GetUnderlyingType(pType)
    End If
    Return pType
  End Function

  <Extension()>
  Function exFirstChars(pString As String, pLength As Integer, Optional pOffset As Integer = 0, Optional pAddEllipsis As Boolean = False) As String
    If pString Is Nothing Then Return ""
    Dim lStr As String = Nothing
    ' A pOffset past the end makes Substring throw. A shorter remainder is returned whole, so
    ' "abcdef".exFirstChars(3, 4) gives "ef". The ellipsis is added whenever requested, even if
    ' nothing was cut.
    If pString.Length > pOffset + pLength Then
      lStr = pString.Substring(pOffset, pLength)
    Else
      lStr = pString.Substring(pOffset)
    End If
    Return lStr & If(pAddEllipsis, "...", "")
  End Function


  <Extension()>
  Function exToAlphaNumeric(pData As String) As String
    ' Nothing stays Nothing here, unlike exFirstChars, which returns "".
    If (pData Is Nothing) Then
      Return Nothing
    Else
      Return Utilities.AlphaNumeric(pData)
    End If
  End Function

  <Extension()>
  Function exToNumbersOnly(pData As String) As String
    If (pData Is Nothing) Then
      Return Nothing
    Else
      Return Utilities.NumbersOnly(pData)
    End If
  End Function

  <Extension()>
  Function exToCharsOnly(pData As String) As String
    If (pData Is Nothing) Then
      Return Nothing
    Else
      Return Utilities.CharsOnly(pData)
    End If
  End Function

  <Extension()>
  Function exValueOrDefault(Of TKey, TValue)(pDict As IDictionary(Of TKey, TValue), pKey As TKey) As TValue
    If pDict.ContainsKey(pKey) Then
      Return pDict(pKey)
    Else
      'Verify that the value to be returned is a String - in which case, an empty String should be returned
      'If it's something other than a String, then just return the default value for the current Type (which will likely be Nothing)
      If GetType(TValue) Is GetType(String) Then
        Return CType(CObj(String.Empty), TValue)
      Else
        Return Nothing
      End If
    End If
  End Function

  <Extension()>
  Function exValueOrDefault(Of TKey, TValue)(pDict As IDictionary(Of TKey, TValue), pKey As TKey, pDefaultValue As TValue) As TValue
    If pDict.ContainsKey(pKey) Then
      Return pDict(pKey)
    Else
      Return pDefaultValue
    End If
  End Function

#End Region

#Region "Dictionary Extensions"
  <Extension()>
  Sub exConsume(Of TKey, TValue)(pDict1 As IDictionary(Of TKey, TValue),
                              pDict2 As IDictionary(Of TKey, TValue),
                              pMergeType As eDupMergeStyle)
    ' pDict1 is changed in place. Under ThrowError, keys before the mismatching one have already
    ' been added when the exception is raised.
    For Each lKey In pDict2.Keys
      If Not pDict1.ContainsKey(lKey) Then
        'Not a dup, so just add to the dictionary
        pDict1.Add(lKey, pDict2(lKey))
      Else
        'Dealing with a dup
        Select Case pMergeType
          Case eDupMergeStyle.IgnoreDups
            Continue For
          Case eDupMergeStyle.OverwriteDups
            pDict1(lKey) = pDict2(lKey)
          Case eDupMergeStyle.ThrowError
            If Not Object.Equals(pDict1(lKey), pDict2(lKey)) Then
              Throw New Exception(String.Format("Dictionary Values for key {0} do not match {1} vs {2}", lKey, pDict1(lKey), pDict2(lKey)))
            End If
        End Select
      End If
    Next
  End Sub

  <Extension()>
  Function exMerge(Of TKey, TValue)(pDict1 As IDictionary(Of TKey, TValue),
                                 pDict2 As IDictionary(Of TKey, TValue),
                                 pMergeType As eDupMergeStyle) As Dictionary(Of TKey, TValue)
    'Create a new return Dictionary
    Dim lReturnVal As New Dictionary(Of TKey, TValue)
    'Merge both Dictionaries into the return Dictionary
    lReturnVal.exConsume(pDict1, pMergeType)
    ' pDict1 is consumed first, so OverwriteDups lets pDict2 win and IgnoreDups keeps pDict1. The
    ' result uses the default key comparer whatever the inputs use, so keys that differ only in
    ' case stay separate.
    lReturnVal.exConsume(pDict2, pMergeType)
    'Return the resulting Dictionary
    Return lReturnVal
  End Function

#End Region

#Region "StringBuilder Extensions"

  <Extension()>
  Sub exAppendFormatLine(pSb As System.Text.StringBuilder, format As String, Arg0 As Object, Optional Arg1 As Object = Nothing, Optional Arg2 As Object = Nothing, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing)
    ' Unused arguments are passed as Nothing, so only placeholders {0} to {4} are valid and an
    ' unset one prints empty.
    pSb.AppendFormat(format, Arg0, Arg1, Arg2, Arg3, Arg4)
    pSb.AppendLine()
  End Sub

#End Region

#Region "Date Extensions"

  <Extension()>
  Function exAddWeekdays(pDate As DateTime, pDays As Integer) As DateTime
    ' Counts only Monday to Friday steps in either direction and keeps the time of day. Friday +1
    ' and Saturday +1 both give Monday, and 0 returns pDate unchanged even on a weekend.
    Dim lIterator As Integer = If(pDays < 0, -1, 1)
    Dim lDaysToAdd As Integer = Math.Abs(pDays)
    Dim lDaysAdded As Integer = 0
    Dim lReturnDate As DateTime = pDate
    While (lDaysAdded < lDaysToAdd)
      lReturnDate = lReturnDate.AddDays(lIterator)
      If Not ((lReturnDate.DayOfWeek = DayOfWeek.Saturday) OrElse
              (lReturnDate.DayOfWeek = DayOfWeek.Sunday)) Then
        lDaysAdded += 1
      End If
    End While
    Return lReturnDate
  End Function

  <Extension()>
  Function exSetTime(pDate As Date, pHour As Integer) As Date
    Return exSetTime(pDate, pHour, 0, 0, 0)
  End Function

  <Extension()>
  Function exSetTime(pDate As Date, pHour As Integer, pMinute As Integer) As Date
    Return exSetTime(pDate, pHour, pMinute, 0, 0)
  End Function

  <Extension()>
  Function exSetTime(pDate As Date, pHour As Integer, pMinute As Integer, pSecond As Integer) As Date
    Return exSetTime(pDate, pHour, pMinute, pSecond, 0)
  End Function

  <Extension()>
  Function exSetTime(pDate As Date, pHour As Integer, pMinute As Integer, pSecond As Integer, pMillisecond As Integer) As Date
    ' The new Date has Kind Unspecified whatever pDate's Kind is, and out-of-range parts throw.
    Return New Date(pDate.Year, pDate.Month, pDate.Day, pHour, pMinute, pSecond, pMillisecond)
  End Function

  <Extension()>
  Function exFirstDayOfMonth(pDate As DateTime) As DateTime
    Return New DateTime(pDate.Year, pDate.Month, 1)
  End Function

  <Extension()>
  Function exLastDayOfMonth(pDate As DateTime) As DateTime
    ' The result is midnight of the last day, so a "<=" test against it excludes later times that
    ' day.
    Return New DateTime(pDate.Year, pDate.Month, Date.DaysInMonth(pDate.Year, pDate.Month))
  End Function

  <Extension()>
  Function exToString(pDate As Date?) As String
    Return exToString(pDate, Nothing, DateTimeFormatInfo.CurrentInfo)
  End Function

  <Extension()>
  Function exToString(pDate As Date?, pFormat As String) As String
    Return exToString(pDate, pFormat, DateTimeFormatInfo.CurrentInfo)
  End Function

  <Extension()>
  Function exToString(pDate As Date?, pProvider As IFormatProvider) As String
    Return exToString(pDate, Nothing, pProvider)
  End Function

  <Extension()>
  Function exToString(pDate As Date?, pFormat As String, pProvider As IFormatProvider) As String
    If pDate.HasValue Then
      Return pDate.Value.ToString(pFormat, pProvider)
    Else
      Return String.Empty
    End If
  End Function


  <Extension()>
  Public Function exToRelativeDateString(ByVal pDate As Date) As String
    ' DateTime comparison ignores Kind, so pDate must be local time here and UTC for
    ' exToRelativeDateStringUtc.
    Return GetRelativeDateValue(pDate, Date.Now)
  End Function

  <Extension()>
  Public Function exToRelativeDateStringUtc(ByVal pDate As Date) As String
    Return GetRelativeDateValue(pDate, Date.UtcNow)
  End Function

  Private Function GetRelativeDateValue(ByVal pDate As DateTime, pCompareTo As DateTime) As String
    'If the date is in the future, then just use the default, otherwise figure out the relative value
    'This is consistent with how time tags behave on Facebook
    If (pDate.CompareTo(pCompareTo) <= 0) Then
      Dim lTimeSpan As TimeSpan = pCompareTo.Subtract(pDate)


      ' N0 rounds the fractional counts, so 1.5 days prints "2 days ago" and 23.6 hours prints "24
      ' hours ago". Only a gap of exactly 24 hours reaches "yesterday". Month names follow the
      ' current culture.
      If (lTimeSpan.TotalDays >= 365) Then
        'More than a year ago
        Return pDate.ToString("MMMM d, yyyy")

      ElseIf (lTimeSpan.TotalDays >= 7) Then
        'More than a week ago
        Return pDate.ToString("MMMM d")

      ElseIf (lTimeSpan.TotalDays > 1) Then
        'Less than a week ago
        'Change to Integer value
        Return String.Format("{0:N0} days ago", lTimeSpan.TotalDays)

      ElseIf (lTimeSpan.TotalDays = 1) Then
        'Yesterday
        Return "yesterday"

      ElseIf (lTimeSpan.TotalHours >= 2) Then
        'Less than a day ago
        Return String.Format("{0:N0} hours ago", lTimeSpan.TotalHours)

      ElseIf (lTimeSpan.TotalMinutes >= 60) Then
        'Less than 2 hours ago
        Return "more than an hour ago"

      ElseIf (lTimeSpan.TotalMinutes >= 5) Then
        'Less than 1 hour
        '5 minutes or more
        Return String.Format("{0:N0} minutes ago", lTimeSpan.TotalMinutes)

      ElseIf (lTimeSpan.TotalMinutes >= 1) Then
        'Less than 5 minutes
        Return "a few minutes ago"

      Else
        'Less than a minute ago
        Return "less than a minute ago"

      End If

    End If

    'Fall back is to use the general format
    'This happens any time the date occurs in the future
    Return pDate.ToString("MMMM d, yyyy")

  End Function

  <Extension()>
  Public Function exGetPriorDay(pDate As DateTime, pDay As DayOfWeek) As DateTime
    Return GetPriorDay(pDate, pDay)
  End Function

  <Extension()>
  Public Function exGetNextDay(pDate As DateTime, pDay As DayOfWeek, Optional pSetTimeTo2359599999 As Boolean = False) As DateTime
    Return GetNextDay(pDate, pDay, pSetTimeTo2359599999)
  End Function

  ''' <summary>
  ''' The short date string converts back to Date through the current culture, so the result has a
  ''' midnight time.
  ''' </summary>
  Private Function GetPriorDay(ByVal pDate As Date, ByVal pDay As DayOfWeek) As Date
    ' DayOfWeek runs Sunday=0 to Saturday=6, so the offset lands in -7..-1. From Wednesday, Monday
    ' is 1-3 = -2 days, and Wednesday itself is a full week back.
    Dim lOffset = pDay - pDate.DayOfWeek
    If lOffset >= 0 Then
      lOffset -= 7
    End If

    'Call ToShortDateString to get rid of the time - takes care of us if last occurence was not at 0:00:00

    Return pDate.AddDays(lOffset).ToShortDateString()

  End Function

  ''' <summary>
  ''' With pSetTimeTo2359599999 set, the time becomes 23:59:59.9999 on that day instead of midnight.
  ''' </summary>
  Private Function GetNextDay(ByVal pDate As Date, ByVal pDay As DayOfWeek, Optional pSetTimeTo2359599999 As Boolean = False) As Date

    ' The offset lands in 1..7. From Friday, Monday is 1-5+7 = 3 days ahead, and Friday itself is
    ' a week ahead.
    Dim lOffset = pDay - pDate.DayOfWeek
    If lOffset <= 0 Then
      lOffset += 7
    End If

    'Call ToShortDateString to get rid of the time - takes care of us if last occurence was not at 0:00:00

    Return pDate.AddDays(lOffset).ToShortDateString() & If(pSetTimeTo2359599999, " 23:59:59.9999", "")

  End Function
#End Region

#Region "Enum Extensions"

  ''' <summary>
  ''' Gets the value of the CodedEnumValue attribute of a member of an extension of EnumString(Of ).
  ''' </summary>
  ''' <typeparam name="valType">The type of EnumString that pEnumString derives from.</typeparam>
  ''' <param name="pEnumString">Object deriving from EnumString(Of ).</param>
  ''' <remarks>If attribute cannot be found, returns an empty string</remarks>
  ''' <returns>String</returns>
  <Extension()>
  Public Function exToCode(Of valType As {EnumString(Of valType), New})(ByVal pEnumString As valType) As String
    If pEnumString Is Nothing Then
      Return ""
    Else
      Return pEnumString.Code
    End If
  End Function

  ''' <summary>
  ''' Finds the CodedEnumValue.Code field.
  ''' </summary>
  ''' <param name="pEnumVal">The enumeration value to get the code for.</param>
  ''' <returns>CodedEnumValue.Code if it exists, else ""</returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function exCode(pEnumVal As System.Enum) As String
    Return CodedEnum.GetCode(pEnumVal)
  End Function

  ''' <summary>
  ''' Finds the description of the enumeration value.
  ''' </summary>
  ''' <param name="pEnumVal">The enumeration value to get the description for.</param>
  ''' <returns>The description returned by CodedEnum.GetDescription</returns>
  ''' <remarks></remarks>
  <Extension()>
  Public Function exDescription(pEnumVal As System.Enum) As String
    Return CodedEnum.GetDescription(pEnumVal)
  End Function

#End Region

#Region "Entity List Extensions"

  <Extension()>
  Public Function exToBaseObjectDict(Of entityType As StandardBaseObject)(pList As IEnumerable(Of entityType)) As StandardBaseObjectDict(Of entityType)
    Return New StandardBaseObjectDict(Of entityType)(pList)
  End Function

  <Extension()>
  Public Function exId(pItem As StandardBaseObject) As Integer
    ' Nothing in an Integer function returns 0, so a missing item cannot be told from an id of 0.
    If IsNothing(pItem) Then
      Return Nothing
    End If
    Return pItem.UniqueId
  End Function

  <Extension()>
  Public Function exId(Of keyType)(pItem As StandardBaseObject(Of keyType)) As keyType
    If IsNothing(pItem) Then
      Return Nothing
    End If
    Return pItem.UniqueId
  End Function

#End Region

#Region "Collection Extensions"

  ''' <summary>Compares the values of IEnumerable Collections</summary>
  <Extension()>
  Public Function exContainsAll(Of T)(pSet1 As IEnumerable(Of T), pSet2 As IEnumerable(Of T)) As Boolean
    ' Except compares distinct values with default equality, so counts and order are ignored. An
    ' empty pSet2 always gives True.
    If Not pSet2.Except(pSet1).Any() Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>Compares the values of IEnumerable Collections</summary>
  <Extension()>
  Public Function exContainsOnly(Of T)(pSet1 As IEnumerable(Of T), pSet2 As IEnumerable(Of T)) As Boolean
    If Not pSet1.Except(pSet2).Any() Then
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>Compares the values of IEnumerable Collections</summary>
  <Extension()>
  Public Function exContainsSame(Of T)(pSet1 As IEnumerable(Of T), pSet2 As IEnumerable(Of T)) As Boolean
    ' Compares the distinct values only, so {1, 1, 2} and {2, 1} match.
    If (pSet1.exContainsAll(pSet2) AndAlso pSet1.exContainsOnly(pSet2)) Then
      Return True
    Else
      Return False
    End If
  End Function

#End Region

End Module
