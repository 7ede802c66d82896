Imports System.Web.Mvc
Imports System.Web.Security
Imports System.DirectoryServices
Imports System.Linq

Namespace Controllers
Public Class LoginController
    Inherits Controller

    Private context As RegistreTraitementContext = New RegistreTraitementContext()
    Public Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)


    Function Login() As ActionResult
        log.Info("Page de connexion.")
        Return View()
    End Function

    ''' <summary>
    ''' Post sur the login method.
    ''' </summary>
    <HttpPost>
    Function Login(ByVal account As Login, ByVal returnUrl As String, Optional ConType As String = "LDAP") As ActionResult

        ' ConType picks the check. "LDAP", the default, validates against the directory, and any
        ' other value compares the stored LocalPwd. Both paths put Utilisateur, Password and Usr
        ' in the session, and other controllers read Usr for logging.
        ViewBag.ErreurConnection = String.Empty
        log.Info("Connexion pour l'utilisateur :" & account.UserName)

        Try
            If ModelState.IsValid = False Then
                Return View(account)
            End If

            If ConType.Equals("LDAP") Then
                log.Info("Connexion LDAP")
                If ValidAccess(account.UserName, account.Password) Then
                    ' The auth cookie is set as soon as the directory accepts the credentials,
                    ' before the Utilisateur row is looked up. A directory account with no
                    ' matching LogonName gets the form back.
                    FormsAuthentication.SetAuthCookie(account.UserName, True)
                    Session.Item("Utilisateur") = context.Utilisateur.FirstOrDefault(Function(x) x.LogonName = account.UserName)
                    Session.Item("Password") = account.Password
                    Session.Item("Usr") = account.UserName
                    If Session.Item("Utilisateur") IsNot Nothing Then
                        Return RedirectToAction("Index", "Traitement")
                    Else
                        log.Error("Pas de session pour l'utilisateur.")
                        Return View(account)
                    End If
                Else
                    log.Error("Erreur de connexion pour l'utilisateur :" & account.UserName)
                    ' A rejected login falls through to the final return, which redisplays the
                    ' form with this message.
                    ViewBag.ErreurConnection = "Mauvais Login/Mot de passe"
                End If
            Else
                log.Info("Connexion locale")
                ' Local login matches the logon name and LocalPwd in one query. If nothing
                ' matches, Utilisateur stays Nothing and the error message is shown.
                Session.Item("Utilisateur") = context.Utilisateur.FirstOrDefault(Function(x) x.LogonName = account.UserName AndAlso x.LocalPwd = account.Password)
                Session.Item("Password") = account.Password
                Session.Item("Usr") = account.UserName
                If Session.Item("Utilisateur") IsNot Nothing Then
                    Return RedirectToAction("Index", "Traitement")
                Else
                    log.Error("Erreur de connexion pour l'utilisateur :" & account.UserName)
                    ViewBag.ErreurConnection = "Mauvais Login/Mot de passe"
                    Return View(account)
                End If
            End If
        Catch ex As Exception
            log.Fatal("Erreur inconnue lors de la connexion pour l'utilisateur :" & account.UserName & Environment.NewLine & "Inner exception :" & Environment.NewLine & ex.InnerException?.ToString, ex)
        End Try

        Return View(account)
    End Function

    Function Disconnect() As ActionResult
        ' The ?. operator lets this log line run even when the session has no Usr. Usr itself is
        ' not cleared here.
        log.Info("Déconnection de l'utilisateur :" & Session("Usr")?.ToString)
        FormsAuthentication.SignOut()
        Session.Item("Utilisateur") = Nothing
        Session.Item("Password") = Nothing
        Return RedirectToAction("Login")
    End Function

    Private Function ValidAccess(ByVal username As String, ByVal password As String) As Boolean
        Dim root As DirectoryEntry = Nothing
        Dim search As DirectorySearcher = Nothing
        Dim result As SearchResult = Nothing
        Try
            ' Binding with the user's own credentials makes the search raise
            ' DirectoryServicesCOMException when they are wrong, and that case returns False.
            root = New DirectoryEntry(My.Settings.AnnuaireConnexion, username, password)

            ' The backslash is escaped first so the backslashes added by the later replacements
            ' are not escaped again. For example, "a*b" becomes "a\2ab" in the filter.
            search = New DirectorySearcher(root, "(SAMAccountName=" & username.Replace("\", "\5c").Replace("*", "\2a").Replace("(", "\28").Replace(")", "\29").Replace(Chr(0), "\00") & ")")
            search.PropertiesToLoad.Add("memberOf")
            result = search.FindOne()

            'Boucle sur les properties de l'AD.
            For Each p In result.Properties
                Dim prop = CType(p, DictionaryEntry)
                For Each x In prop.Value

                    ' The check succeeds when any value of a loaded property contains the part of
                    ' the logon name before the first dot, ignoring case. For "jean.dupont" it
                    ' looks for "jean", and a name without a dot is used whole.
                    If x.ToString.ToLower.Contains(username.Split("."c)(0).ToLower) Then
                        Return True
                    End If

                Next
            Next


        Catch ex As DirectoryServicesCOMException 'Erreur de connexion
            Return False

        Catch ex2 As Exception
            ' Other errors are logged and end in False. One example is FindOne returning Nothing
            ' for an unknown account, which makes result.Properties throw.
            log.Error("Erreur lors de la recherche dans l'annuaire pour l'utilisateur :" & username, ex2)
        End Try

        Return False
    End Function

End Class
End Namespace
