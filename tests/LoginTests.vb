''' <summary>
''' Tests local sign-in and sign-out. A correct password opens the register. A wrong password
''' returns the login form with status 200 and a message, and an empty password fails field
''' validation. Disconnect redirects to the root and ends the session, and it also redirects there
''' when no session exists.
''' </summary>
Public Class LoginTests

    <Fact>
    Public Sub LocalSignInOpensTheRegister()
        LogIn("jean.dupont", "agent1")
    End Sub

    <Fact>
    Public Sub WrongPasswordOrEmptyFieldIsRefused()
        Dim client = NewClient()
        Dim wrong = Post(client, "/Login/Login", {"UserName", "jean.dupont", "Password", "faux", "ConType", "Local"})
        Assert.Equal(HttpStatusCode.OK, wrong.StatusCode)
        Assert.Contains("Mauvais Login/Mot de passe", Text(wrong))
        Dim empty = Text(Post(client, "/Login/Login", {"UserName", "jean.dupont", "Password", "", "ConType", "Local"}))
        Assert.Matches("field-validation-error[^>]*>[^<]*Mot de passe", empty)
    End Sub

    <Fact>
    Public Sub DisconnectEndsTheSession()
        Dim client = LogIn("jean.dupont", "agent1")
        Dim res = GetPage(client, "/Login/Disconnect")
        Assert.Equal("/", res.Headers.Location?.OriginalString)
        Assert.DoesNotContain("Jean Dupont", Text(GetPage(client, "/Traitement/Index")))
        ' With no session, as once it has expired.
        Assert.Equal("/", GetPage(NewClient(), "/Login/Disconnect").Headers.Location?.OriginalString)
    End Sub
End Class
