''' <summary>
''' Trims company names, with Nothing giving an empty string, and sends one plain mail through an
''' SmtpClient built from configuration.
''' </summary>
Public Module kmtWebUtils

    Public Function CleanCompanyName(ByVal sName As String) As String
        If sName Is Nothing Then Return ""
        Return sName.Trim
    End Function

    'host, port and from address come from Web.config system.net/mailSettings/smtp
    Public Sub SendEmail(ByVal sToList As String, ByVal sSubject As String, ByVal sBody As String)
        Using oMessage As New Net.Mail.MailMessage(), oClient As New Net.Mail.SmtpClient()
            ' To.Add splits a comma-separated list into several recipients.
            oMessage.To.Add(sToList)
            oMessage.Subject = sSubject
            oMessage.Body = sBody
            oClient.Send(oMessage)
        End Using
    End Sub

End Module
