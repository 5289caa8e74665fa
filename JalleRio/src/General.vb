' Development and Production name the same values as Dev and Prod, for callers that spell them out.
Public Enum eEnvironment
  NotSet
  Dev
  Test
  Cert
  Demo
  Prod
  Development = Dev
  Production = Prod
End Enum

Public Class General
  Public Shared Function DetermineEnvironment() As JalleRio.eEnvironment
    ' A missing setting defaults to "", which fails to parse and so yields NotSet.
    Return DetermineEnvironment(AppSettingsHelper.GetString("App.Environment", ""))
  End Function

  Public Shared Function DetermineEnvironment(pEnvironmentString As String) As JalleRio.eEnvironment
    Try
      ' The case-insensitive parse accepts names such as "prod" or "Production", as well as
      ' numeric strings. Empty or unknown names throw and fall through to the prefix check.
      Return [Enum].Parse(GetType(eEnvironment), pEnvironmentString, True)
    Catch ex As Exception
      ' The first three letters, uppercased, choose the value, so "PRODUCTION-EU" gives Prod.
      ' Shorter or unmatched strings give NotSet.
      If (Not String.IsNullOrWhiteSpace(pEnvironmentString)) AndAlso pEnvironmentString.Length >= 3 Then
        Select Case pEnvironmentString.ToUpper.Substring(0, 3)
          Case "DEV"
            Return eEnvironment.Dev
          Case "TES"
            Return eEnvironment.Test
          Case "CER"
            Return eEnvironment.Cert
          Case "DEM"
            Return eEnvironment.Demo
          Case "PRO"
            Return eEnvironment.Prod
        End Select
      End If
    End Try
    Return eEnvironment.NotSet
  End Function

End Class
