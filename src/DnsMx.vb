Imports DnsClient
Imports DnsClient.Protocol

Public Class DnsMx
    ''' <summary>
    ''' The MX host names of the domain, best (lowest) preference first; empty where it has none.
    ''' Asks the system's name servers.
    ''' </summary>
    Public Shared Function GetMXRecords(ByVal domain As String) As String()
        Dim lookup As New LookupClient()
        Dim result As IDnsQueryResponse = lookup.Query(domain, QueryType.MX)
        Return result.Answers.MxRecords().OrderBy(Function(mx) mx.Preference).Select(Function(mx) mx.Exchange.Value.TrimEnd("."c)).ToArray()
    End Function
End Class
