Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>The three risk steps of a processing activity: AccesIllegitime, ModificationNonDesiree, DisparitionDonnee.</summary>
Public Class RisqueTests

    ''' <summary>Opens one of our pages, checks it has the button, posts its form with the button and returns where it leads.</summary>
    Private Shared Function Walk(client As HttpClient, page As String, button As String, ParamArray fields As String()) As String
        ' The form's action is read from the page, so the post goes to the page's real target. The
        ' regex needs action to come before method in the form tag.
        Dim html = Text(GetPage(client, page))
        Assert.Contains($"name=""{button}""", html)
        Dim action = Regex.Match(html, "<form action=""([^""]+)""[^>]*method=""post""").Groups(1).Value
        ' The button is sent by name with the value x, after the caller's fields. The result is
        ' the redirect target, or Nothing when the answer is not a redirect.
        Return Post(client, action, fields.Concat({button, "x"}).ToArray()).Headers.Location?.OriginalString
    End Function

    Private Shared Function Db(query As String) As String
        Return Sql("USE rgpd_registre; " & query)
    End Function

    Private Shared Function Flags(id As String) As String
        ' With tabs removed, the flags read as four digits: 1000 has only ToModify set, 0100 only
        ' ToControlContact, 0010 only ToControlDPD and 0001 only IsValid.
        Return Db($"SELECT ToModify, ToControlContact, ToControlDPD, IsValid FROM Traitement WHERE Id={id}").Replace(vbTab, "")
    End Function

    <Fact>
    Public Sub RiskIsCreatedThenUpdatedAndLinkedToTheActivity()
        Dim agent = LogIn("jean.dupont", "agent1")
        Dim id = NewTraitement(agent)
        ' One measure is saved first so each risk can be linked to it.
        Post(agent, $"/MesureTraitement/Create/{id}", {"titreMsr", "Chiffrement", "descrMesure", "d", "commMsr", "c"})
        Dim msr = Db($"SELECT Id FROM MesureTraitement WHERE IdTraitement={id}")
        ' Each tuple gives the risk's table and controller, the activity column pointing to it,
        ' and its link table to measures, whose name order differs between the three.
        For Each r In {("AccesIllegitime", "IdAccesIll", "MesureTraitementAccesIllegitimes"),
                       ("ModificationNonDesiree", "IdModNonDesiree", "ModificationNonDesireeMesureTraitements"),
                       ("DisparitionDonnee", "IdDispDonnee", "MesureTraitementDisparitionDonnees")}
            ' risk is re-read on each call, so every query follows whatever risk the activity
            ' currently points to.
            Dim risk = Function() Db($"SELECT {r.Item2} FROM Traitement WHERE Id={id}")
            ' Returns the ids of one link table for the current risk, sorted and comma-joined, or
            ' - when there are none. Threat sources 1 and 2 give 1,2.
            Dim linked = Function(table As String, col As String) Db($"SELECT IFNULL(GROUP_CONCAT({col}_Id ORDER BY 1), '-') FROM {table} WHERE {r.Item1}_Id={risk()}")
            ' PrcpFond saves and leaves, and srcMenace is repeated once for each checked source.
            Post(agent, $"/{r.Item1}/Create/{id}", {"srcMenace", "1", "srcMenace", "2", "srcRisque", "3", "msrRisque", msr, "idGravite", "3", "idVraisemblance", "2", "PrcpFond", "x"})
            Assert.Equal("3" & vbTab & "2", Db($"SELECT IdGravite, IdVraisemblance FROM {r.Item1} WHERE Id={risk()}"))
            Assert.Equal("1,2", linked($"SourceMenace{r.Item1}s", "SourceMenace"))
            Assert.Equal("3", linked($"SourceRisque{r.Item1}s", "SourceRisque"))
            Assert.Equal(msr, linked(r.Item3, "MesureTraitement"))
            ' The edit sends no srcRisque or msrRisque, so the risk-source links are emptied.
            Post(agent, $"/{r.Item1}/Edit/{id}", {"srcMenace", "3", "idGravite", "4", "idVraisemblance", "1", "PrcpFond", "x"})
            Assert.Equal("4" & vbTab & "1", Db($"SELECT IdGravite, IdVraisemblance FROM {r.Item1} WHERE Id={risk()}"))
            Assert.Equal("3", linked($"SourceMenace{r.Item1}s", "SourceMenace"))
            Assert.Equal("-", linked($"SourceRisque{r.Item1}s", "SourceRisque"))
            Dim page = Text(GetPage(agent, $"/{r.Item1}/Edit/{id}"))
            ' The edit page shows the saved state: only threat 3 checked and gravity 4 selected.
            Assert.Contains("name=""srcMenace"" value=""3"" checked=""checked""", page)
            Assert.DoesNotContain("name=""srcMenace"" value=""1"" checked", page)
            Assert.Contains("<option selected=""selected"" value=""4"">", page)
            ' An edit whose save fails (its gravity deleted meanwhile) leaves the saved risk as it was.
            Dim saved = risk()
            ' MAX(Id)+1 is a gravity id with no row, so the save fails. The pointer, the scores
            ' and the source set all stay as they were: 3, not 1.
            Post(agent, $"/{r.Item1}/Edit/{id}", {"srcMenace", "1", "idGravite", Db("SELECT MAX(Id) + 1 FROM Gravite"), "idVraisemblance", "2", "PrcpFond", "x"})
            Assert.Equal(saved, risk())
            Assert.Equal("4" & vbTab & "1", Db($"SELECT IdGravite, IdVraisemblance FROM {r.Item1} WHERE Id={risk()}"))
            Assert.Equal("3", linked($"SourceMenace{r.Item1}s", "SourceMenace"))
        Next
    End Sub

    <Fact>
    Public Sub UploadedPdfIsListedOpensAndCanBeDeleted()
        Dim agent = LogIn("jean.dupont", "agent1")
        Dim id = NewTraitement(agent)
        Dim name = "risque-" & id & ".pdf", pdf = MakePdf("risque")
        ' Create with uploadFile stores the file and redirects to the same step's Edit page.
        Dim res = Post(agent, $"/ModificationNonDesiree/Create/{id}", {"idGravite", "1", "idVraisemblance", "1", "uploadFile", "x"}, (name, pdf))
        Assert.Equal($"/ModificationNonDesiree/Edit/{id}", res.Headers.Location?.OriginalString)
        Dim page = Text(GetPage(agent, $"/ModificationNonDesiree/Edit/{id}"))
        Assert.Contains("Fichier uploadé avec succès", page)
        ' The columns split on tab into the id first and then the virtual path.
        Dim file = Db($"SELECT Id, Path FROM Fichier WHERE IdTraitement={id}").Split(vbTab)
        Assert.Equal("~/Fichier/Informatique/" & name, file(1))
        Assert.Contains($">{name}</a>", page)
        Assert.Contains($"/ModificationNonDesiree/DeleteDoc/{file(0)}?idTrt={id}", page)
        Dim opened = GetPage(agent, "/AccesIllegitime/OpenPDF?file=" & Uri.EscapeDataString(file(1)))
        ' OpenPDF answers with a redirect, here reached through another step's controller, and
        ' following it must return the uploaded bytes.
        Assert.Equal(pdf, GetPage(agent, opened.Headers.Location.OriginalString).Content.ReadAsByteArrayAsync().Result)
        ' A file parameter that is an absolute URL instead of a stored path gives 404.
        Assert.Equal(HttpStatusCode.NotFound, GetPage(agent, "/ModificationNonDesiree/OpenPDF?file=" & Uri.EscapeDataString("https://example.com/x.pdf")).StatusCode)
        ' Files belong to the activity, so another step's page lists the same one.
        Assert.Contains($">{name}</a>", Text(GetPage(agent, $"/DisparitionDonnee/Create/{id}")))
        ' A server page is stored by no step; another service's agent deletes nothing, whichever step's link he follows.
        For Each c In {"MesureTraitement", "AccesIllegitime", "ModificationNonDesiree", "DisparitionDonnee"}
            For Each a In {"Create", "Edit"}
                ' Every step is tried on both Create and Edit with an .aspx body, with scores
                ' included so the risk steps accept the post.
                Post(agent, $"/{c}/{a}/{id}", {"idGravite", "1", "idVraisemblance", "1", "uploadFile", "x"}, ("page-" & id & ".aspx", Encoding.ASCII.GetBytes("<% Response.Write(42) %>")))
            Next
        Next
        Dim paul = LogIn("paul.durand", "agent2")
        For Each c In {"Traitement", "MesureTraitement", "AccesIllegitime", "ModificationNonDesiree", "DisparitionDonnee"}
            ' The second agent follows each controller's DeleteDoc link for the PDF.
            GetPage(paul, $"/{c}/DeleteDoc/{file(0)}?idTrt={id}")
        Next
        ' Only the PDF is still recorded for the activity.
        Assert.Equal(name, Db($"SELECT GROUP_CONCAT(Nom) FROM Fichier WHERE IdTraitement={id}"))
        ' No file starting with page- and the activity id was written to the service folder.
        Assert.Empty(IO.Directory.GetFiles(IO.Path.Combine(Environment.GetEnvironmentVariable("RGPD_APP"), "Fichier", "Informatique"), "page-" & id & "*"))
        GetPage(agent, $"/ModificationNonDesiree/DeleteDoc/{file(0)}?idTrt={id}")
        ' The owner's delete, by contrast, removes the record.
        Assert.Equal("0", Db($"SELECT COUNT(*) FROM Fichier WHERE IdTraitement={id}"))
    End Sub

    <Fact>
    Public Sub WholeWizardCanBeWalkedWithItsButtons()
        Dim agent = LogIn("jean.dupont", "agent1")
        Dim id = NewTraitement(agent)
        ' Suivant on the measures leads to the first risk's Create page.
        Assert.Equal($"/AccesIllegitime/Create/{id}", Post(agent, $"/MesureTraitement/Create/{id}", {"titreMsr", "Sauvegarde", "descrMesure", "d", "commMsr", "c", "Suivant", "x"}).Headers.Location?.OriginalString)
        Dim risk = {"srcMenace", "1", "idGravite", "2", "idVraisemblance", "2"}
        ' While the risks are new, each Suivant leads to the next step's Create page.
        Assert.Equal($"/ModificationNonDesiree/Create/{id}", Walk(agent, $"/AccesIllegitime/Create/{id}", "Suivant", risk))
        Assert.Equal($"/DisparitionDonnee/Create/{id}", Walk(agent, $"/ModificationNonDesiree/Create/{id}", "Suivant", risk))
        ' the step's own button leads to its Edit page, which shows what was saved
        Assert.Equal($"/DisparitionDonnee/Edit/{id}", Walk(agent, $"/DisparitionDonnee/Create/{id}", "DispDonn", risk))
        Assert.Contains("name=""srcMenace"" value=""1"" checked", Text(GetPage(agent, $"/DisparitionDonnee/Edit/{id}")))
        ' Precedent goes back one Edit page at a time, from the last risk to the measures.
        Assert.Equal($"/ModificationNonDesiree/Edit/{id}", Walk(agent, $"/DisparitionDonnee/Edit/{id}", "Precedent", risk))
        Assert.Equal($"/AccesIllegitime/Edit/{id}", Walk(agent, $"/ModificationNonDesiree/Edit/{id}", "Precedent", risk))
        Assert.Equal($"/MesureTraitement/Edit/{id}", Walk(agent, $"/AccesIllegitime/Edit/{id}", "Precedent", risk))
        ' The jump buttons lead to the activity, the measures or the last risk from any step.
        Assert.Equal($"/Traitement/Edit/{id}", Walk(agent, $"/AccesIllegitime/Edit/{id}", "PrcpFond", risk))
        Assert.Equal($"/MesureTraitement/Edit/{id}", Walk(agent, $"/ModificationNonDesiree/Edit/{id}", "MsrPrevue", risk))
        Assert.Equal($"/DisparitionDonnee/Edit/{id}", Walk(agent, $"/AccesIllegitime/Edit/{id}", "DispDonn", risk))
        ' Enregistrer on the last step returns to the register, with only ToModify set.
        Assert.Equal("/Traitement/Index", Walk(agent, $"/DisparitionDonnee/Edit/{id}", "Enregistrer", risk))
        Assert.Equal("1000", Flags(id))
    End Sub

    <Fact>
    Public Sub LastStepSubmitsToContactThenDpoOrSendsBack()
        Dim agent = LogIn("jean.dupont", "agent1")
        Dim id = NewTraitement(agent)
        Dim risk = {"idGravite", "1", "idVraisemblance", "1"}
        ' ValidCtc on the last step's create hands the activity to the contact.
        Assert.Equal("/Traitement/Index", Walk(agent, $"/DisparitionDonnee/Create/{id}", "ValidCtc", risk))
        Assert.Equal("0100", Flags(id))
        ' The contact's ValidDpo on the same page passes the activity to the DPO.
        Assert.Equal("/Traitement/Index", Walk(LogIn("marie.martin", "contact1"), $"/DisparitionDonnee/Edit/{id}", "ValidDpo", risk))
        Assert.Equal("0010", Flags(id))
        ' The DPO's toModif sends the activity back to the agent.
        Assert.Equal("/Traitement/Index", Walk(LogIn("claire.petit", "dpo"), $"/DisparitionDonnee/Edit/{id}", "toModif", risk))
        Assert.Equal("1000", Flags(id))
    End Sub

    <Fact>
    Public Sub DetailsShowTheChoicesLeadThroughTheStepsAndValidateByRole()
        Dim agent = LogIn("jean.dupont", "agent1")
        Dim id = NewTraitement(agent)
        For Each c In {"AccesIllegitime", "ModificationNonDesiree", "DisparitionDonnee"}
            ' The last step is saved with ValidCtc and the others with PrcpFond, so after the loop
            ' the activity waits for the contact.
            Post(agent, $"/{c}/Create/{id}", {"srcRisque", "2", "idGravite", "3", "idVraisemblance", "4", If(c = "DisparitionDonnee", "ValidCtc", "PrcpFond"), "x"})
            Dim page = Text(GetPage(agent, $"/{c}/Details/{id}"))
            ' Details pages post to Test, show choices checked but disabled, and give the agent no
            ' Valide button.
            Assert.Contains($"<form action=""/{c}/Test/{id}""", page)
            Assert.Contains("name=""srcRisque"" value=""2"" checked=""checked"" disabled=""disabled""", page)
            Assert.Contains("<option selected=""selected"" value=""4"">", page)
            Assert.DoesNotContain("name=""Valide""", page)
        Next
        ' Details navigation mirrors the wizard's: Suivant goes forward, Precedent goes back,
        ' PrcpFond goes to the activity details and retourAcc goes to the register.
        Assert.Equal($"/ModificationNonDesiree/Details/{id}", Walk(agent, $"/AccesIllegitime/Details/{id}", "Suivant"))
        Assert.Equal($"/AccesIllegitime/Details/{id}", Walk(agent, $"/ModificationNonDesiree/Details/{id}", "Precedent"))
        Assert.Equal($"/ModificationNonDesiree/Details/{id}", Walk(agent, $"/DisparitionDonnee/Details/{id}", "Precedent"))
        Assert.Equal($"/Traitement/Details/{id}", Walk(agent, $"/DisparitionDonnee/Details/{id}", "PrcpFond"))
        Assert.Equal("/Traitement/Index", Walk(agent, $"/AccesIllegitime/Details/{id}", "retourAcc"))
        ' Moving between details pages leaves the flags at 0100, as set on create.
        Assert.Equal("0100", Flags(id))
        Dim contact = LogIn("marie.martin", "contact1"), dpo = LogIn("claire.petit", "dpo")
        ' The contact's Amodif on a risk's details page resets the flags to 1000.
        Assert.Equal("/Traitement/Index", Walk(contact, $"/ModificationNonDesiree/Details/{id}", "Amodif"))
        Assert.Equal("1000", Flags(id))
        ' AccesIllegitime numbers the roles as everywhere else: 2 contact, 3 DPO
        Walk(contact, $"/AccesIllegitime/Details/{id}", "Valide")
        ' The contact's validation keeps ToModify and raises ToControlDPD.
        Assert.Equal("1010", Flags(id))
        Walk(dpo, $"/AccesIllegitime/Details/{id}", "Valide")
        ' The DPO's validation swaps ToControlDPD for IsValid, giving 1001.
        Assert.Equal("1001", Flags(id))
        Walk(dpo, $"/DisparitionDonnee/Details/{id}", "retourModif")
        ' retourModif from the last step's details clears IsValid again.
        Assert.Equal("1000", Flags(id))
    End Sub
End Class
