Imports DnsClient

Public Class Email

  ''' <summary>
  ''' The mail hosts of a domain, most preferred (lowest preference number) first.
  ''' </summary>
  Public Shared Function GetMxRecords(pHost As String) As List(Of String)
    Dim lResponse = New LookupClient().Query(pHost, QueryType.MX)
    Return (From lRecord In lResponse.Answers.MxRecords()
            Order By lRecord.Preference
            Select lRecord.Exchange.Value.TrimEnd("."c)).ToList()
  End Function

End Class
