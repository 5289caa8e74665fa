Imports System.Configuration

''' <summary>
''' Settings kept in a file of their own, "name.config" in appSettings form, read with
''' AppSettingsHelper's rules. A relative name lies in the application base folder, as a relative log
''' file does; the file is created by the first Save.
''' </summary>
Public Class MySettings
    Inherits AppSettingsHelper.WriteManager

    Public Enum eSource
        File
    End Enum

    Public Sub New(ByVal pSource As eSource, ByVal pName As String)
        MyBase.New(ConfigurationManager.OpenMappedExeConfiguration(
                   New ExeConfigurationFileMap With {.ExeConfigFilename = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, pName & ".config")},
                   ConfigurationUserLevel.None))
    End Sub

    Private Function GetValue(ByVal pKeyName As String) As String
        Dim setting As KeyValueConfigurationElement = _myConfig.AppSettings.Settings(pKeyName)
        Return If(setting Is Nothing, Nothing, setting.Value)
    End Function

    Public Function GetString(ByVal pKeyName As String, ByVal pDefault As String) As String
        Return If(GetValue(pKeyName), pDefault)
    End Function

    Public Function GetBoolean(ByVal pKeyName As String, ByVal pDefault As Boolean) As Boolean
        Return AppSettingsHelper.GetBooleanImpl(GetValue(pKeyName), pDefault).Value
    End Function

    Public Function GetDouble(ByVal pKeyName As String, ByVal pDefault As Double) As Double
        Return AppSettingsHelper.GetDoubleImpl(GetValue(pKeyName), pDefault).Value
    End Function

    Public Function GetEnum(Of TEnum As Structure)(ByVal pKeyName As String, ByVal pDefault As TEnum) As TEnum
        Return AppSettingsHelper.GetEnumImpl(Of TEnum)(GetValue(pKeyName), pDefault).Value
    End Function

End Class
