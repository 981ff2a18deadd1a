Imports DnsClient

Public Class DnsMx
    ''' <summary>
    ''' The MX host names of the domain, best (lowest) preference first; empty where it has none.
    ''' Asks the system's name servers.
    ''' </summary>
    Public Shared Function GetMXRecords(ByVal domain As String) As String()
        Return New LookupClient().Query(domain, QueryType.MX).Answers.MxRecords().OrderBy(Function(mx) mx.Preference).Select(Function(mx) mx.Exchange.Value.TrimEnd("."c)).ToArray()
    End Function
End Class
