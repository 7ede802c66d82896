Imports System.Net.Mail
Imports System.Runtime.Remoting.Messaging
Imports System.Web.Mvc
Imports System.Net
Imports System.Data.Entity

''' <summary>
''' Notification derives from Controller, but its code here only builds and sends notification mails
''' between two directory accounts.
''' </summary>
Public Class Notification
    Inherits System.Web.Mvc.Controller
    Public Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' ret becomes True only after Send returns. An unrecognised Cas returns False before any
    ''' directory or SMTP work, and any exception in the lookups or the send is logged and also
    ''' gives False.
    ''' </summary>
    Function sendMail(ByVal FromAgent As String, ByVal ToAgent As String, ByVal Traitement As String, Cas As String)
        Dim ret As Boolean = False
        Try
            Dim body As String = ""

            ' Cas picks one of four HTML bodies; the Traitement text is HTML-encoded so that it is
            ' shown as text inside the markup.
            Select Case Cas
                Case "Verification"
                    body = "Bonjour," & "<br/><br/>Un traitement est soumis à votre validation. Veuillez consulter le registre de traitement. <a href=https://intranet.example/rgpd.html>ICI</a><br/>" & "Traitement : " & WebUtility.HtmlEncode(Traitement) & "<br/><br/>Bien à vous,<br/>Logiciel RGPD"
                Case "Modification"
                    body = "Bonjour," & "<br/><br/>Un traitement que vous avez encodé doit être modifié. Veuillez consulter le registre de traitement. <a href=https://intranet.example/rgpd.html>ICI</a><br/>" & "Traitement : " & WebUtility.HtmlEncode(Traitement) & "<br/><br/>Bien à vous,<br/>Logiciel RGPD"
                Case "Validation"
                    body = "Bonjour," & "<br/><br/>Un de vos traitements a été validé par la DPO.<br/>" & "Traitement : " & WebUtility.HtmlEncode(Traitement) & "<br/><br/>Bien à vous,<br/>Logiciel RGPD"
                Case "Incident"
                    body = "Bonjour," & "<br/><br/>Un nouvel incident à été déclaré.Veuillez consulter le registre des incidents. <a href=https://intranet.example/rgpd.html>ICI</a><br/>" & "Incident : " & WebUtility.HtmlEncode(Traitement) & "<br/><br/>Bien à vous,<br/>Logiciel RGPD"
                Case Else
                    Return ret
            End Select

            ' The directory path comes from ADConnectionString, or from ADConnectionStringCPAS
            ' when the first is missing or empty; an error while reading them leaves myADPath as
            ' it was initialised.
            Dim myADPath As String = ""
            Try
                Dim connectionSettings As System.Configuration.ConnectionStringSettings = System.Configuration.ConfigurationManager.ConnectionStrings("ADConnectionString")
                If connectionSettings Is Nothing OrElse String.IsNullOrEmpty(connectionSettings.ConnectionString) Then
                    connectionSettings = System.Configuration.ConfigurationManager.ConnectionStrings("ADConnectionStringCPAS")
                End If
                myADPath = connectionSettings.ConnectionString
            Catch ex As Exception

            End Try

            ' A path equal to AnnuaireCorp selects the SmtpCorp host, with the sender address and
            ' login taken from the decrypted usrmail and mdpmail settings. Any other path uses
            ' SmtpServeur with credentials taken from the session.
            If myADPath = My.Settings.AnnuaireCorp Then
                Dim SmtpServer As New SmtpClient(My.Settings.SmtpCorp)
                Dim adrootentry As New System.DirectoryServices.DirectoryEntry(My.Settings.AnnuaireCorp)
                ' Account names are escaped before they go into the filter, so characters such as
                ' * or ( are matched as literal text.
                Dim myLDAPQuery As String = "(sAMAccountName=" & EscapeLdapFilter(FromAgent) & ")"
                Dim directorysearcher As New System.DirectoryServices.DirectorySearcher(adrootentry, myLDAPQuery)
                directorysearcher.PropertiesToLoad.Add("mail")
                directorysearcher.PropertiesToLoad.Add("givenName")
                directorysearcher.PropertiesToLoad.Add("sn")
                Dim result As System.DirectoryServices.SearchResult = directorysearcher.FindOne()
                Dim mailFrom As New System.Net.Mail.MailAddress(Cryptage.DecryptData(My.Settings.usrmail))


                Dim adrootentry1 As New System.DirectoryServices.DirectoryEntry(My.Settings.AnnuaireCorp)
                Dim myLDAPQuery1 As String = "(sAMAccountName=" & EscapeLdapFilter(ToAgent) & ")"
                Dim directorysearcher1 As New System.DirectoryServices.DirectorySearcher(adrootentry1, myLDAPQuery1)
                directorysearcher1.PropertiesToLoad.Add("mail")
                directorysearcher1.PropertiesToLoad.Add("givenName")
                directorysearcher1.PropertiesToLoad.Add("sn")
                Dim result1 As System.DirectoryServices.SearchResult = directorysearcher1.FindOne()
                ' The recipient address is the first value of the account's mail attribute. When
                ' no account matches, FindOne gives Nothing and the exception lands in the outer
                ' catch, which returns False.
                Dim mailTo As New System.Net.Mail.MailAddress(result1.Properties("mail")(0).ToString())
                Dim Mail As New System.Net.Mail.MailMessage
                Mail.From = mailFrom
                Mail.To.Add(mailTo)
                ' In this branch only, the subject also names the sending agent.
                Mail.Subject = "NOTIFICATION - RGPD : " & Traitement & " | Agent : " & FromAgent
                Mail.IsBodyHtml = True
                Mail.Body = body
                'Sets log on credentials for Email Server
                SmtpServer.Credentials = New System.Net.NetworkCredential(Cryptage.DecryptData(My.Settings.usrmail), Cryptage.DecryptData(My.Settings.mdpmail))
                'The SMTP server has high security so it utilizes the port 587 with SSL enabled
                SmtpServer.Port = 587
                ' Port 587 with SSL is set on this client only; the other branch keeps the
                ' client's defaults apart from DeliveryMethod.
                SmtpServer.EnableSsl = True
                'Sends Email Template
                SmtpServer.Send(Mail)
            Else
                Dim SmtpServer As New SmtpClient(My.Settings.SmtpServeur)
                Dim adrootentry As New System.DirectoryServices.DirectoryEntry(My.Settings.AnnuaireServeur, "administrateur", "<AD_PASSWORD>")
                Dim myLDAPQuery As String = "(sAMAccountName=" & EscapeLdapFilter(FromAgent) & ")"
                Dim directorysearcher As New System.DirectoryServices.DirectorySearcher(adrootentry, myLDAPQuery)
                directorysearcher.PropertiesToLoad.Add("mail")
                directorysearcher.PropertiesToLoad.Add("givenName")
                directorysearcher.PropertiesToLoad.Add("sn")
                Dim result As System.DirectoryServices.SearchResult = directorysearcher.FindOne()
                ' Here the sender address is the mail attribute of FromAgent's own account, not a
                ' configured mailbox.
                Dim mailFrom As New System.Net.Mail.MailAddress(result.Properties("mail")(0).ToString())


                Dim adrootentry1 As New System.DirectoryServices.DirectoryEntry(My.Settings.AnnuaireServeur, "administrateur", "<AD_PASSWORD>")
                Dim myLDAPQuery1 As String = "(sAMAccountName=" & EscapeLdapFilter(ToAgent) & ")"
                Dim directorysearcher1 As New System.DirectoryServices.DirectorySearcher(adrootentry1, myLDAPQuery1)
                directorysearcher1.PropertiesToLoad.Add("mail")
                directorysearcher1.PropertiesToLoad.Add("givenName")
                directorysearcher1.PropertiesToLoad.Add("sn")
                Dim result1 As System.DirectoryServices.SearchResult = directorysearcher1.FindOne()
                Dim mailTo As New System.Net.Mail.MailAddress(result1.Properties("mail")(0).ToString())
                Dim Mail As New System.Net.Mail.MailMessage
                Mail.From = mailFrom
                Mail.To.Add(mailTo)
                Mail.Subject = "NOTIFICATION - RGPD : " & Traitement
                Mail.IsBodyHtml = True
                Mail.Body = body
                ' Session("Utilisateur") and Session("Password") must be set by the login flow;
                ' the logon name is sent with the CORP domain prefix.
                Dim user As String = System.Web.HttpContext.Current.Session("Utilisateur").LogonName.ToString
                Dim mypassExchange As String = System.Web.HttpContext.Current.Session("Password")
                SmtpServer.Credentials = New System.Net.NetworkCredential("CORP\" & user, mypassExchange)
                SmtpServer.DeliveryMethod = SmtpDeliveryMethod.Network
                'Sends Email Template
                SmtpServer.Send(Mail)
            End If

            ret = True
        Catch ex As Exception
            log.Error("Erreur lors de l'envoi de la notification " & Cas & " à " & ToAgent, ex)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Backslash is replaced first, so the backslashes added by the later Replace calls are not
    ''' escaped again. For example, "a*(b)" becomes "a\2a\28b\29". Nothing in gives Nothing out.
    ''' </summary>
    Private Shared Function EscapeLdapFilter(ByVal value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(ChrW(0), "\00")
    End Function
End Class
