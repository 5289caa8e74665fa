Imports System.Configuration


''' <summary>
''' Reads appSettings keys and returns the caller's default when a key is missing or its text will
''' not convert. WriteManager does the writing.
''' </summary>
Public Class AppSettingsHelper

#Region " - Get just the value of a simple AppSettings key"

    Public Shared Function GetString(
                  ByVal pKeyName As String,
                  Optional ByVal pDefault As String = "") As String

        ' A key that exists with an empty value is returned as it is. Only a missing key gives the
        ' default.
        Dim retVal As String = ConfigurationManager.AppSettings(pKeyName)

        '...just return the default value if the key wasn't found AND NO OVERLOAD OF DEFAULT WAS SPECIFIED...just to keep things simple!
        If retVal Is Nothing Then Return pDefault

        Return retVal

    End Function


    ''' <summary>
    ''' Returns Nothing when the key is missing or is not a whole number, so callers can tell that
    ''' apart from any real value.
    ''' </summary>
    Public Shared Function GetInt32(
                  ByVal pKeyName As String) As Int32?

        Return GetInt32Impl(ConfigurationManager.AppSettings(pKeyName), Nothing)

    End Function


    Public Shared Function GetInt32(
                  ByVal pKeyName As String,
                  ByVal pDefault As Int32) As Int32

        Return GetInt32Impl(ConfigurationManager.AppSettings(pKeyName), pDefault)

    End Function


    Friend Shared Function GetInt32Impl(
                             ByVal pRawValue As String,
                             ByVal pDefault As Int32?) As Int32?

        '...just return the default value if the key wasn't found or is not Numeric...
        If pRawValue Is Nothing OrElse
           Not IsNumeric(pRawValue) Then Return pDefault

        ' IsNumeric also passes values like "1.5" or "99999999999". Convert.ToInt32 throws on
        ' those, and the default is returned.
        Try
            Return Convert.ToInt32(pRawValue)
        Catch ex As Exception
            Return pDefault
        End Try

    End Function


    Public Shared Function GetDouble(
                  ByVal pKeyName As String) As Double?

        Return GetDoubleImpl(ConfigurationManager.AppSettings(pKeyName), Nothing)

    End Function


    Public Shared Function GetDouble(
                  ByVal pKeyName As String,
                  ByVal pDefault As Double) As Double

        Return GetDoubleImpl(ConfigurationManager.AppSettings(pKeyName), pDefault)

    End Function


    Friend Shared Function GetDoubleImpl(
                             ByVal pRawValue As String,
                             ByVal pDefault As Double?) As Double?

        '...just return the default value if the key wasn't found or is not Numeric...
        If pRawValue Is Nothing OrElse
           Not IsNumeric(pRawValue) Then Return pDefault

        ' Conversion follows the current culture's number format.
        Try
            Return Convert.ToDouble(pRawValue)
        Catch ex As Exception
            Return pDefault
        End Try

    End Function


    Public Shared Function GetBoolean(
                  ByVal pKeyName As String) As Boolean?

        Return GetBooleanImpl(ConfigurationManager.AppSettings(pKeyName), Nothing)

    End Function


    Public Shared Function GetBoolean(
                  ByVal pKeyName As String,
                  ByVal pDefault As Boolean) As Boolean

        Return GetBooleanImpl(ConfigurationManager.AppSettings(pKeyName), pDefault)

    End Function


    Friend Shared Function GetBooleanImpl(
                             ByVal pRawValue As String,
                             ByVal pDefault As Boolean?) As Boolean?

        '...just return the default value if the key wasn't found...
        If pRawValue Is Nothing Then Return pDefault

        ' Accepts yes/true/1/y/t and no/false/0/n/f in any case. Any other text gives the default.
        pRawValue = pRawValue.ToLower()

        '...for the record, I use StringComparer.OrdinalIgnoreCase for these string comparisons, which was new to me:
        If {"yes", "true", "1", "y", "t"}.Contains(pRawValue, StringComparer.OrdinalIgnoreCase) Then Return True
        If {"no", "false", "0", "n", "f"}.Contains(pRawValue, StringComparer.OrdinalIgnoreCase) Then Return False

        '...avoiding an Exception just to depress me with a return statement:
        Return pDefault

    End Function

    Public Shared Function GetEnum(Of TEnum As Structure)(
                  ByVal pKeyName As String) As TEnum?

        Return GetEnumImpl(Of TEnum)(ConfigurationManager.AppSettings(pKeyName), Nothing)

    End Function


    Public Shared Function GetEnum(Of TEnum As Structure)(
                  ByVal pKeyName As String,
                  ByVal pDefault As TEnum) As TEnum

        ' A non-null default is passed in, so .Value always has a value.
        Return GetEnumImpl(Of TEnum)(ConfigurationManager.AppSettings(pKeyName), pDefault).Value

    End Function


    Friend Shared Function GetEnumImpl(Of TEnum As Structure)(
                             ByVal pRawValue As String,
                             ByVal pDefault As TEnum?) As TEnum?

        '...just return the default value if the key wasn't found...
        If pRawValue Is Nothing Then Return pDefault

        Try
            ' Case is ignored. A numeric string also parses, even when no member has that value.
            Return DirectCast(System.Enum.Parse(GetType(TEnum), pRawValue, True), TEnum)
        Catch ex As Exception
            Return pDefault
        End Try

    End Function

#End Region

#Region " - Write"

    ''' <summary>
    ''' Edits the running executable's config file. Changes reach disk only when Save is called.
    ''' </summary>
    Public Class WriteManager

        Protected _myConfig As System.Configuration.Configuration

        Sub New()

            '...open up for edit:
            _myConfig = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)

        End Sub

        Protected Sub New(ByVal pConfig As System.Configuration.Configuration)
            _myConfig = pConfig
        End Sub

        Public Sub Save()

            '...save changes back to file:
            _myConfig.Save(ConfigurationSaveMode.Modified)

            '...refresh section so new values take effect
            ConfigurationManager.RefreshSection("appSettings")

        End Sub

        Public Sub SetValue(ByVal pKeyName As String,
                            ByVal pValue As Object)

            '...build value...
            Dim configVal As String = Nothing

            ' Nothing is stored as an empty value, which GetString then returns instead of its
            ' default.
            If pValue Is Nothing Then
                configVal = ""
            Else
                configVal = pValue.ToString()
            End If

            '...assign value...
            If _myConfig.AppSettings.Settings(pKeyName) IsNot Nothing Then
                _myConfig.AppSettings.Settings(pKeyName).Value = configVal
            Else
                _myConfig.AppSettings.Settings.Add(pKeyName, configVal)
            End If

        End Sub

    End Class

#End Region

End Class
