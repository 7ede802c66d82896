Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>Sign-in through the directory stand-in, and the notification mails (read from the maildir).</summary>
Public Class AnnuaireTests

    <Fact>
    Public Sub LdapSignInTakesTheDirectoryPassword()
        ' Claire Petit signs in through the directory; her name and the role page link on the
        ' index page show the bind succeeded and she got the DPO's rights.
        Dim page = Text(GetPage(LogIn("claire.petit", "dpo-ad", "LDAP"), "/Traitement/Index"))
        Assert.Contains("Claire Petit", page)
        Assert.Contains("/GestionRole/GererRole", page) ' the DPO's menu
        ' The directory refuses a bind whose password differs from the account's, so this sign-in
        ' must come back with the error message.
        Dim wrong = Post(NewClient(), "/Login/Login", {"UserName", "jean.dupont", "Password", "agent1", "ConType", "LDAP"})
        Assert.Contains("Mauvais Login/Mot de passe", Text(wrong))
        ' dupont's account name is part of jean.dupont's: he is signed in as himself.
        Sql("INSERT INTO rgpd_registre.Utilisateur (DisplayName, LogonName, IdService, IdRole) SELECT 'Pierre Dupont', 'dupont', 2, 1 FROM DUAL WHERE NOT EXISTS (SELECT 1 FROM rgpd_registre.Utilisateur WHERE LogonName = 'dupont')")
        ' The row is inserted only when no 'dupont' user exists yet, so reruns add no duplicate;
        ' the page must name Pierre Dupont and not Jean Dupont, so the account name must match
        ' whole, not as part of a longer one.
        Dim his = Text(GetPage(LogIn("dupont", "dupont-ad", "LDAP"), "/Traitement/Index"))
        Assert.Contains("Pierre Dupont", his)
        Assert.DoesNotContain("Jean Dupont", his)
    End Sub

    <Fact>
    Public Sub ValidationStepsMailTheEncoderContactOrDpo()
        Dim nom = Unique("Mail-")
        Dim agent = LogIn("jean.dupont", "agent1-ad", "LDAP"), contact = LogIn("marie.martin", "contact1-ad", "LDAP"), dpo = LogIn("claire.petit", "dpo-ad", "LDAP")
        Dim id = NewTraitement(agent, nom)
        ' The number of mails about this activity expected so far; each step below must add
        ' exactly one.
        Dim count = 0
        ' Posts one button of a validation page for the activity, checks the redirect, then checks
        ' that the newest mail went to the expected person and carries the expected phrase and
        ' activity name.
        Dim expect = Sub(client As HttpClient, path As String, button As String, recipient As String, phrase As String)
                         Dim res = Post(client, path & id, {"idGravite", "1", "idVraisemblance", "1", button, "x"})
                         Assert.Equal("/Traitement/Index", res.Headers.Location?.OriginalString)
                         count += 1
                         Dim mails = MailsAbout(nom)
                         Assert.Equal(count, mails.Count)
                         ' Last() is the newest mail, as MailsAbout sorts oldest first.
                         Assert.Equal(recipient & "@corp.example", mails.Last().Recipient)
                         Assert.Contains(phrase, mails.Last().Body)
                         Assert.Contains("Traitement : " & nom, mails.Last().Body)
                     End Sub
        ' The six steps run in order on the same activity; each sends its mail to the encoder, the
        ' contact or the DPO.
        expect(contact, "/Traitement/Test/", "Amodif", "jean.dupont", "Un traitement que vous avez encodé doit être modifié.")
        expect(contact, "/Traitement/Test/", "Valide", "jean.dupont", "Un de vos traitements a été validé par la DPO.")
        expect(dpo, "/Traitement/Test/", "retourModif", "jean.dupont", "Un traitement que vous avez encodé doit être modifié.")
        expect(agent, "/DisparitionDonnee/Create/", "ValidCtc", "marie.martin", "Un traitement est soumis à votre validation.")
        expect(contact, "/DisparitionDonnee/Edit/", "ValidDpo", "claire.petit", "Un traitement est soumis à votre validation.")
        expect(dpo, "/DisparitionDonnee/Edit/", "toModif", "jean.dupont", "Un traitement que vous avez encodé doit être modifié.")
    End Sub

    <Fact>
    Public Sub DeclaredIncidentMailsTheDpo()
        Dim nom = Unique("Incident réseau ")
        Dim res = Post(LogIn("jean.dupont", "agent1-ad", "LDAP"), "/Incident/Create", {"Nom", nom, "DateConstat", "2024-05-02",
                       "IdLieuIncident", "1", "IdCauseIncident", "1", "IdAgent", "1", "IdService", "1"})
        Assert.Equal("/Traitement/Index", res.Headers.Location?.OriginalString)
        ' The name is unique, so exactly one mail should carry it in its subject.
        Dim mail = Assert.Single(MailsAbout(nom))
        Assert.Equal("claire.petit@corp.example", mail.Recipient)
        Assert.Contains("Un nouvel incident à été déclaré.", mail.Body)
        Assert.Contains("Incident : " & nom, mail.Body)
    End Sub

    ''' <summary>The mails received with the subject "NOTIFICATION - RGPD : name", oldest first: recipient and HTML body, decoded.</summary>
    Private Function MailsAbout(name As String) As List(Of (Recipient As String, Body As String))
        Dim list As New List(Of (Recipient As String, Body As String))
        ' Reads each file in the maildir's new folder, ordered by last write time.
        For Each f In New DirectoryInfo(Path.Combine(Environment.GetEnvironmentVariable("RGPD_MAILDIR"), "new")).GetFiles().OrderBy(Function(x) x.LastWriteTimeUtc)
            ' Line endings are normalised first, then the text is split at the first blank line
            ' into headers and body; the limit of 2 keeps blank lines inside the body.
            Dim parts = File.ReadAllText(f.FullName).Replace(vbCrLf, vbLf).Split(vbLf & vbLf, 2)
            ' Unfolds continued header lines, a newline followed by spaces or tabs, so each header
            ' sits on one line for the multiline match.
            Dim head = Regex.Replace(parts(0), "\n[ \t]+", " ")
            ' A missing header gives an empty string, as a failed match's group value is empty.
            Dim header = Function(key As String) Regex.Match(head, "^" & key & ": (.*)$", RegexOptions.Multiline).Groups(1).Value
            If Decode(header("Subject")) = "NOTIFICATION - RGPD : " & name Then
                ' The body is read as base64 UTF-8 HTML, then its entities are decoded.
                list.Add((header("To"), WebUtility.HtmlDecode(Encoding.UTF8.GetString(Convert.FromBase64String(parts(1))))))
            End If
        Next
        Return list
    End Function

    ''' <summary>Decodes the RFC 2047 words (=?utf-8?B?...?= or ?Q?) of a header.</summary>
    Private Function Decode(value As String) As String
        ' The trailing whitespace is taken with each encoded word, so adjacent words join without
        ' a space.
        Return Regex.Replace(value, "=\?utf-8\?([BQ])\?([^?]*)\?=\s*",
            Function(m)
                If m.Groups(1).Value.ToUpper() = "B" Then Return Encoding.UTF8.GetString(Convert.FromBase64String(m.Groups(2).Value))
                ' Q form: underscores become spaces and each =XX becomes the character with that
                ' byte value, one character per byte.
                Dim latin = Regex.Replace(m.Groups(2).Value.Replace("_", " "), "=([0-9A-Fa-f]{2})", Function(h) ChrW(Convert.ToInt32(h.Groups(1).Value, 16)))
                ' The characters are turned back into bytes and read as UTF-8, so =C3=A9 gives the
                ' bytes C3 A9 and thus é.
                Return Encoding.UTF8.GetString(latin.Select(Function(c) CByte(AscW(c))).ToArray())
            End Function, RegexOptions.IgnoreCase)
    End Function
End Class
