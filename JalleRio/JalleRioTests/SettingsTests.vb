Imports System.Configuration
Imports System.IO
Imports JalleRio
Imports Xunit

''' <summary>
''' Values come from the test project's App.config, which these asserts assume holds the listed
''' keys.
''' </summary>
Public Class SettingsTests

  <Fact>
  Sub AppSettings_ReadTypedValues()
    Assert.Equal("JalleRioTests", AppSettingsHelper.GetString("App.Name"))
    ' Typed reads parse the config text, and the default is used only when the key is missing or
    ' parsing fails.
    Assert.Equal(42, AppSettingsHelper.GetInt32("Count", 0))
    Assert.Equal(0.5, AppSettingsHelper.GetDouble("Ratio", 0))
    Assert.True(AppSettingsHelper.GetBoolean("Flag", False))
    Assert.False(AppSettingsHelper.GetBoolean("Off", True))
    Assert.Equal(eEnvironment.Prod, AppSettingsHelper.GetEnum("Env", eEnvironment.NotSet))
  End Sub

  <Fact>
  Sub AppSettings_MissingOrBadTextGivesDefault()
    Assert.Equal("d", AppSettingsHelper.GetString("Missing", "d"))
    ' A key that is present with empty text gives "", not the default.
    Assert.Equal("", AppSettingsHelper.GetString("Blank", "d"))
    Assert.Equal(7, AppSettingsHelper.GetInt32("Bad", 7))
    Assert.Equal(7, AppSettingsHelper.GetInt32("Big", 7))
    ' Without a default, a missing or bad value gives Nothing.
    Assert.Null(AppSettingsHelper.GetInt32("Missing"))
    Assert.Null(AppSettingsHelper.GetDouble("Bad"))
    Assert.True(AppSettingsHelper.GetBoolean("Bad", True))
    Assert.Null(AppSettingsHelper.GetEnum(Of eEnvironment)("Bad"))
  End Sub

  ' Mono's ConfigurationManager.AppSettings keeps the old values after a save in the same process,
  ' so the check reopens the file.
  <Fact>
  Sub WriteManager_SavesToTheConfigFile()
    ' A GUID key can't collide with a real setting or with one left by an earlier run.
    Dim lKey As String = "Written." & Guid.NewGuid().ToString("N")
    Dim lWriter As New AppSettingsHelper.WriteManager()
    Try
      lWriter.SetValue(lKey, 12)
      lWriter.Save()
      Assert.Equal("12", ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).AppSettings.Settings(lKey).Value)
      ' Setting Nothing saves an empty value, and the key stays.
      lWriter.SetValue(lKey, Nothing)
      lWriter.Save()
      Assert.Equal("", ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None).AppSettings.Settings(lKey).Value)
    Finally
      ' The key is removed through a freshly opened Configuration and saved, so the config file
      ' ends as it began even if an assertion failed.
      Dim lConfig As Configuration = ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.None)
      lConfig.AppSettings.Settings.Remove(lKey)
      lConfig.Save(ConfigurationSaveMode.Modified)
    End Try
  End Sub

  <Fact>
  Sub MySettings_SavesItsOwnFileAndReadsItBack()
    Dim lName As String = "JalleRioTests." & Guid.NewGuid().ToString("N")
    Dim lFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, lName & ".config")
    Try
      ' With the File source, the settings live in "<name>.config" in the base directory, which
      ' Save creates.
      Dim lSettings As New MySettings(MySettings.eSource.File, lName)
      ' Before anything is saved, reads fall back to the defaults.
      Assert.Equal("none", lSettings.GetString("Printer", "none"))
      Assert.True(lSettings.GetBoolean("Cut", True))
      lSettings.SetValue("Printer", "Receipt")
      lSettings.SetValue("Cut", "n")
      lSettings.SetValue("Ratio", 0.5)
      lSettings.SetValue("Env", "prod")
      lSettings.SetValue("Bad", "abc")
      lSettings.Save()
      Assert.True(File.Exists(lFile))

      ' A new instance rereads the file, so the values below come from disk.
      Dim lReopened As New MySettings(MySettings.eSource.File, lName)
      Assert.Equal("Receipt", lReopened.GetString("Printer", "none"))
      ' "n" reads as False and "prod" reads as Prod, ignoring case. "abc" can't become a Double,
      ' so 1.5 comes back.
      Assert.False(lReopened.GetBoolean("Cut", True))
      Assert.Equal(0.5, lReopened.GetDouble("Ratio", 0))
      Assert.Equal(eEnvironment.Prod, lReopened.GetEnum("Env", eEnvironment.NotSet))
      Assert.Equal(1.5, lReopened.GetDouble("Bad", 1.5))
    Finally
      File.Delete(lFile)
    End Try
  End Sub

  <Fact>
  Sub DetermineEnvironment_ReadsAppEnvironment()
    ' The test App.config sets the environment to Test.
    Assert.Equal(eEnvironment.Test, General.DetermineEnvironment())
  End Sub

  ''' <summary>
  ''' Matching ignores case and accepts a full name or its first three letters. "pr" is too short,
  ''' and empty or unknown text gives NotSet.
  ''' </summary>
  <Theory>
  <InlineData("Production", eEnvironment.Prod)>
  <InlineData("development", eEnvironment.Dev)>
  <InlineData("Testing", eEnvironment.Test)>
  <InlineData("cer", eEnvironment.Cert)>
  <InlineData("DEMOnstration", eEnvironment.Demo)>
  <InlineData("pr", eEnvironment.NotSet)>
  <InlineData("", eEnvironment.NotSet)>
  <InlineData("staging", eEnvironment.NotSet)>
  Sub DetermineEnvironment_ParsesNamesAndThreeLetterPrefixes(pText As String, pExpected As eEnvironment)
    Assert.Equal(pExpected, General.DetermineEnvironment(pText))
  End Sub

End Class
