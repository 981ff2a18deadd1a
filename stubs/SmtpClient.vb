' Stand-in for one member of System.Net.Mail.SmtpClient: Mono throws NotImplementedException
' ("Default credentials are not supported") when UseDefaultCredentials is set to True. Windows would offer
' the service account's credentials, which don't exist here: True sends the mail without a login.
' The rest is Mono's own SmtpClient.
Public Class SmtpClient
    Inherits System.Net.Mail.SmtpClient

    Public Shadows WriteOnly Property UseDefaultCredentials As Boolean
        Set(ByVal value As Boolean)
            If value Then Credentials = Nothing
        End Set
    End Property
End Class
