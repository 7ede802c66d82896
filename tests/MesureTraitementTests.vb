''' <summary>Wizard step 2: the measures planned for a processing activity.</summary>
Public Class MesureTraitementTests

    ''' <summary>
    ''' Rows come in insertion order, with title, explanation and comment separated by tabs, so
    ''' comparing whole strings also checks the order.
    ''' </summary>
    Private Shared Function Rows(id As String) As String
        Return Sql($"SELECT Titre, Explication, Commentaire FROM rgpd_registre.MesureTraitement WHERE IdTraitement = {id} ORDER BY Id")
    End Function

    <Fact>
    Public Sub MeasuresPickedOnCreateAndEditAreSavedAndShown()
        Dim client = LogIn("jean.dupont", "agent1")
        ' A fresh activity per test keeps each test's measures apart.
        Dim id = NewTraitement(client)
        ' The Create page offers the measure catalogue as data attributes carrying each title and
        ' description.
        Assert.Contains("data-titre=""Chiffrement"" data-description=""Chiffrement des données stockées""", Text(GetPage(client, "/MesureTraitement/Create/" & id)))

        ' Measures are posted as parallel repeated keys, where the n-th titreMsr, descrMesure and
        ' commMsr form one row. Suivant moves to the first risk step.
        Dim created = Post(client, "/MesureTraitement/Create/" & id, {"titreMsr", "Chiffrement", "descrMesure", "Disques chiffrés", "commMsr", "c1",
                                                                      "titreMsr", "Sauvegarde", "descrMesure", "Chaque nuit", "commMsr", "c2", "Suivant", "Suivant"})
        Assert.Equal("/AccesIllegitime/Create/" & id, created.Headers.Location?.OriginalString)
        ' ids holds one id per line, with the Chiffrement row first.
        Dim ids = Sql($"SELECT Id FROM rgpd_registre.MesureTraitement WHERE IdTraitement = {id} ORDER BY Id").Split(vbLf)
        Dim edit = Text(GetPage(client, "/MesureTraitement/Edit/" & id))
        ' The edit page carries each saved row's id in an oldId field, which the post uses to tell
        ' kept rows from new ones.
        Assert.Contains($"name=""oldId"" value=""{ids(0)}""", edit)
        Assert.Contains("Chaque nuit", edit)

        ' The first row is kept with a new comment, the second dropped, a third added.
        Dim edited = Post(client, "/MesureTraitement/Edit/" & id, {"oldId", ids(0), "oldTitreMsr", "Chiffrement", "oldDescrMesure", "Disques chiffrés", "oldCommMsr", "c1 revu",
                                                                   "titreMsr", "Contrôle d'accès", "descrMesure", "Agents habilités", "commMsr", "c3", "Suivant", "Suivant"})
        ' After an edit, Suivant leads to the next step's Edit page rather than its Create page.
        Assert.Equal("/AccesIllegitime/Edit/" & id, edited.Headers.Location?.OriginalString)
        ' Only the row sent back as oldId remains, updated from its old* fields, and the new
        ' titreMsr row is added after it. Sauvegarde was not sent back, so it is gone.
        Assert.Equal("Chiffrement	Disques chiffrés	c1 revu" & vbLf & "Contrôle d'accès	Agents habilités	c3", Rows(id))
        Dim details = Text(GetPage(client, "/MesureTraitement/Details/" & id))
        ' Details renders each measure as one table row of title, explanation and comment.
        Assert.Contains("<td>Contrôle d'accès</td><td>Agents habilités</td><td>c3</td>", details)
        Assert.DoesNotContain("Chaque nuit", details)
    End Sub

    <Fact>
    Public Sub StepButtonsLeadWhereTheActionsSendThem()
        Dim client = LogIn("jean.dupont", "agent1")
        Dim id = NewTraitement(client)
        Dim page = "/MesureTraitement/Create/" & id
        ' Without any measure the page comes back with the alert and the catalogue to pick from.
        Dim alert = Text(Post(client, page, {"Suivant", "Suivant"}))
        Assert.Contains("Veuillez définir au minimum une mesure.", alert)
        Assert.Contains("data-titre=""Sauvegarde""", alert)
        ' Precedent saves the measure sent with it and leads back to the activity's Edit page; the
        ' next query finds that row.
        Assert.Equal("/Traitement/Edit/" & id, Post(client, page, {"titreMsr", "Sauvegarde", "descrMesure", "d", "commMsr", "", "Precedent", "Précédent"}).Headers.Location?.OriginalString)
        Dim oldId = Sql($"SELECT Id FROM rgpd_registre.MesureTraitement WHERE IdTraitement = {id}")
        Dim row = {"oldId", oldId, "oldTitreMsr", "Sauvegarde", "oldDescrMesure", "d", "oldCommMsr", ""}
        ' From this step's Edit page, each risk button opens that step's Edit page, and both
        ' PrcpFond and Precedent return to the activity.
        For Each t In {("AccIll", "/AccesIllegitime/Edit/"), ("ModNonDesi", "/ModificationNonDesiree/Edit/"), ("DispDonn", "/DisparitionDonnee/Edit/"),
                       ("PrcpFond", "/Traitement/Edit/"), ("Precedent", "/Traitement/Edit/"), ("Suivant", "/AccesIllegitime/Edit/")}
            Assert.Equal(t.Item2 & id, Post(client, "/MesureTraitement/Edit/" & id, row.Concat({t.Item1, "x"}).ToArray()).Headers.Location?.OriginalString)
        Next
        ' Sauvegarder stays on the page: the form comes back still listing the row's id.
        Dim saved = Text(Post(client, "/MesureTraitement/Edit/" & id, row.Concat({"Sauvegarder", "Sauvegarder"}).ToArray()))
        Assert.Contains($"name=""oldId"" value=""{oldId}""", saved)
        ' Removing every measure without adding one brings the alert back and keeps nothing.
        Assert.Contains("Veuillez définir au minimum une mesure", Text(Post(client, "/MesureTraitement/Edit/" & id, {"Sauvegarder", "Sauvegarder"})))
        ' An empty result means no measure row is left for this activity.
        Assert.Equal("", Rows(id))
    End Sub

    <Fact>
    Public Sub UploadedPdfIsListedThenDeleted()
        Dim client = LogIn("jean.dupont", "agent1")
        Dim id = NewTraitement(client)
        Dim name = $"mesures-{id}.pdf"
        ' uploadFile stores the file without any measure and redirects to Edit rather than to the
        ' next step.
        Dim res = Post(client, "/MesureTraitement/Create/" & id, {"uploadFile", "Ajouter le fichier"}, (name, MakePdf("Mesures")))
        Assert.Equal("/MesureTraitement/Edit/" & id, res.Headers.Location?.OriginalString)
        ' The name includes the activity id, so the lookup by activity and name finds only this
        ' upload.
        Dim fileId = Sql($"SELECT Id FROM rgpd_registre.Fichier WHERE IdTraitement = {id} AND Nom = '{name}'")
        Dim edit = Text(GetPage(client, "/MesureTraitement/Edit/" & id))
        Assert.Contains("Fichier uploadé avec succès", edit)
        ' The stored path sits under ~/Fichier/Informatique, and the page passes it escaped to
        ' OpenPDF.
        Assert.Contains($"/MesureTraitement/OpenPDF?file=~%2FFichier%2FInformatique%2F{name}", edit)
        ' The success notice appears once, on the first page after the upload.
        Assert.DoesNotContain("Fichier uploadé avec succès", Text(GetPage(client, "/MesureTraitement/Edit/" & id)))
        ' DeleteDoc is a GET with the file id in the route and the activity in idTrt, and it
        ' returns to that activity's Edit page.
        Assert.Equal("/MesureTraitement/Edit/" & id, GetPage(client, $"/MesureTraitement/DeleteDoc/{fileId}?idTrt={id}").Headers.Location?.OriginalString)
        Assert.Equal("", Sql($"SELECT Id FROM rgpd_registre.Fichier WHERE Id = {fileId}"))
    End Sub

    <Fact>
    Public Sub DetailsButtonsNavigateAndValidate()
        Dim agent = LogIn("jean.dupont", "agent1")
        Dim id = NewTraitement(agent)
        ' One measure is saved first so the details page has content.
        Post(agent, "/MesureTraitement/Create/" & id, {"titreMsr", "Chiffrement", "descrMesure", "d", "commMsr", "", "Suivant", "Suivant"})
        Dim test = "/MesureTraitement/Test/" & id
        ' Test is the form action of the Details page. Every button redirects to a Details page,
        ' except retourAcc, which goes to the register index.
        For Each t In {("retourAcc", "/Traitement/Index"), ("Precedent", "/Traitement/Details/" & id), ("PrcpFond", "/Traitement/Details/" & id), ("Msrprevue", "/MesureTraitement/Details/" & id),
                       ("Suivant", "/AccesIllegitime/Details/" & id), ("AccIll", "/AccesIllegitime/Details/" & id), ("ModNonDesi", "/ModificationNonDesiree/Details/" & id), ("DispDonn", "/DisparitionDonnee/Details/" & id)}
            Assert.Equal(t.Item2, Post(agent, test, {t.Item1, "x"}).Headers.Location?.OriginalString)
        Next
        ' The agent who declared the activity gets no Valide button.
        Assert.DoesNotContain("name=""Valide""", Text(GetPage(agent, "/MesureTraitement/Details/" & id)))
        ' flags re-reads the four workflow columns as one tab-separated line after each post.
        Dim flags = Function() Sql($"SELECT ToModify, ToControlContact, ToControlDPD, IsValid FROM rgpd_registre.Traitement WHERE Id = {id}")

        Dim contact = LogIn("marie.martin", "contact1")
        Assert.Contains($"action=""/MesureTraitement/Test/{id}""", Text(GetPage(contact, "/MesureTraitement/Details/" & id)))
        ' The contact's validation keeps ToModify and sets ToControlDPD, handing the activity to
        ' the DPO.
        Assert.Equal("/Traitement/Index", Post(contact, test, {"Valide", "Valider"}).Headers.Location?.OriginalString)
        Assert.Equal("1	0	1	0", flags())
        Dim dpo = LogIn("claire.petit", "dpo")
        ' The DPO's À modifier clears ToControlDPD, and ToModify was already 1.
        Post(dpo, test, {"Amodif", "À modifier"})
        Assert.Equal("1	0	0	0", flags())
        ' The DPO's validation sets IsValid.
        Post(dpo, test, {"Valide", "Valider"})
        Assert.Equal("1	0	0	1", flags())
        ' Once the activity is valid, the DPO's details page offers retourModif, which clears
        ' IsValid again.
        Assert.Contains("name=""retourModif""", Text(GetPage(dpo, "/MesureTraitement/Details/" & id)))
        Post(dpo, test, {"retourModif", "Renvoyer en modification"})
        Assert.Equal("1	0	0	0", flags())
    End Sub
End Class
