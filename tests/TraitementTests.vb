Imports System.IO

''' <summary>
''' Each test signs in as a seeded account, with jean.dupont and marie.martin in service 1,
''' paul.durand in another and claire.petit as DPO. It creates its own row under a Unique name, so
''' rows left by earlier runs do not change the assertions. It then checks both the HTML and the
''' database through Sql.
''' </summary>
Public Class TraitementTests

    ''' <summary>Posts the Create form (step 1) and returns the new row's id, read from the redirect.</summary>
    Private Function Creer(client As HttpClient, nom As String) As Long
        ' DonneePers is sent twice, which links personal-data ids 1 and 3 (checked as "1,3"
        ' later). DonneeAJour is sent as true then false, and the Create test expects it stored as
        ' 1.
        Dim res = Post(client, "/Traitement/Create", {"Nom", nom, "DonneePers", "1", "DonneePers", "3", "donneeSens", "2", "SupportDonnee", "1",
            "PersonneConcernee", "2", "DureeConservationDonnee", "2", "LegitimationCaracterePersonnel", "2", "LegitimationCaractereSensible", "3",
            "FinaliteDonnee", "1", "DonneeAJour", "true", "DonneeAJour", "false", "PrincipeProportionnalite", "pp", "GestionSousTraitance", "gst",
            "RemContact", "", "RemDPD", "", "MsrPrevue", "Mesures prévues"})
        ' The client does not follow redirects, so the 302 target is read here. A null Location
        ' fails the StartsWith below.
        Dim loc = res.Headers.Location?.OriginalString
        Assert.StartsWith("/MesureTraitement/Create/", loc)
        ' For example, "/MesureTraitement/Create/42" gives 42.
        Return CLng(loc.Substring(loc.LastIndexOf("/"c) + 1))
    End Function

    ''' <summary>
    ''' The field named by button, posted with value "x", selects the Edit action: Sauvegarder
    ''' saves, AccIll goes to the illegitimate-access form and uploadFile stores the attached file.
    ''' </summary>
    Private Function Editer(client As HttpClient, id As Long, button As String, Optional remDpd As String = "",
                            Optional file As (Name As String, Bytes As Byte())? = Nothing) As HttpResponseMessage
        ' Nom embeds the id so the saved row can be matched exactly. DonneePers now carries only
        ' 4, and DonneeAJour carries only false.
        Return Post(client, "/Traitement/Edit/" & id, {"Nom", "Modifié " & id, "DonneePers", "4", "SupportDonnee", "2", "IdPersonneConcerne", "1",
            "IdDureeConservationDonnee", "3", "IdLegitimationPersonnel", "1", "IdLegitimationSensible", "1", "IdFinaliteDonnee", "2",
            "DonneeAJour", "false", "PrincipeProportionnalite", "pp2", "GestionSousTraitance", "gst2", "RemContact", "", "RemDPD", remDpd, button, "x"}, file)
    End Function

    <Fact>
    Public Sub IndexListsByRoleFiltersAndShowsIncidents()
        Dim jean = LogIn("jean.dupont", "agent1")
        Dim nomInf = Unique("Trt-"), nomRh = Unique("Trt-")
        Dim id = Creer(jean, nomInf)
        Creer(LogIn("paul.durand", "agent2"), nomRh)
        ' Only the SELECT prints a row under -N -B, so incident holds the new incident id. The
        ' incident is placed in service 1, the same service as jean.
        Dim incident = Sql("INSERT INTO rgpd_incident.Incident (Nom, DateCreation, DateConstat, IsInfoPersConcerne, IsInfoAutorite, IdLieuIncident, IdCauseIncident, IdAgent, IdService) " &
                           "VALUES ('Incident " & nomInf & "', CURDATE(), CURDATE(), 0, 0, 1, 1, 1, 1); SELECT LAST_INSERT_ID();")

        Dim page = Text(GetPage(jean, "/Traitement/Index"))
        Assert.Contains(nomInf, page)
        Assert.DoesNotContain(nomRh, page)
        ' Each link is matched with its closing quote, so id 4 cannot be matched by a link to 42.
        For Each lien In {"/Traitement/Details/", "/Traitement/Edit/", "/Traitement/Desactive/"}
            Assert.Contains(lien & id & """", page)
        Next
        Assert.Contains("/Incident/Details/" & incident & """", page)
        Assert.Contains("/Incident/Edit/" & incident & """", page)

        Dim dpo = LogIn("claire.petit", "dpo")
        ' TriService 2 selects paul's service, so only nomRh remains.
        Dim rh = Text(Post(dpo, "/Traitement/Index", {"TriEtat", "Tout voir", "TriService", "2"}))
        Assert.Contains(nomRh, rh)
        Assert.DoesNotContain(nomInf, rh)
        ' A new row is not valid, so the "Traitement valide" filter hides it even across every
        ' service (-1). It is flagged ToModify, so the "à modifier" filter shows it.
        Assert.DoesNotContain(nomInf, Text(Post(dpo, "/Traitement/Index", {"TriEtat", "Traitement valide", "TriService", "-1"})))
        Assert.Contains(nomInf, Text(Post(dpo, "/Traitement/Index", {"TriEtat", "Traitement à modifier", "TriService", "1"})))
    End Sub

    <Fact>
    Public Sub DesactiveAndActiveMoveARowBetweenTheLists()
        Dim jean = LogIn("jean.dupont", "agent1")
        Dim nom = Unique("Trt-")
        Dim id = Creer(jean, nom)
        ' A plain GET deactivates the row. The response is ignored, and only the two lists are
        ' checked.
        GetPage(jean, "/Traitement/Desactive/" & id)
        Assert.DoesNotContain(nom, Text(GetPage(jean, "/Traitement/Index")))
        Dim desactives = Text(GetPage(jean, "/Traitement/IndexDesactive"))
        Assert.Contains(nom, desactives)
        Assert.Contains("/Traitement/Active/" & id & """", desactives)
        GetPage(jean, "/Traitement/Active/" & id)
        Assert.Contains(nom, Text(GetPage(jean, "/Traitement/Index")))
        Assert.DoesNotContain(nom, Text(GetPage(jean, "/Traitement/IndexDesactive")))
    End Sub

    <Fact>
    Public Sub CreateSavesTheRowWithItsLinksAndGoesToTheMeasures()
        Dim jean = LogIn("jean.dupont", "agent1")
        ' The Create form pre-fills Nom with a service prefix and number, such as "Inf-12/".
        Assert.Matches("name=""Nom""[^>]*value=""Inf-\d+/""", Text(GetPage(jean, "/Traitement/Create")))
        Dim id = Creer(jean, Unique("Trt-"))
        ' The expected string uses literal tabs, matching Sql's tab-separated output. Form names
        ' such as PersonneConcernee are saved in the Id… columns. The contact is set from the
        ' service (Marie Martin), and a new row starts IsActif 1 and ToModify 1.
        Assert.Equal("1	Jean Dupont	Marie Martin	2	2	2	3	1	1	1	1",
                     Sql("SELECT IdService, AgentEncodeur, AgentContact, IdPersonneConcerne, IdDureeConservationDonnee, IdLegitimationPersonnel, IdLegitimationSensible, IdFinaliteDonnee, DonneeAJour, IsActif, ToModify FROM rgpd_registre.Traitement WHERE Id = " & id))
        ' Only the personal-data list has two ids, so only it needs ORDER BY to give a fixed
        ' "1,3".
        Assert.Equal("1,3	2	1", Sql("SELECT (SELECT GROUP_CONCAT(DonneeCaracterePersonnel_Id ORDER BY 1) FROM rgpd_registre.DonneeCaracterePersonnelTraitements WHERE Traitement_Id = " & id & "), " &
                                    "(SELECT GROUP_CONCAT(DonneeCaractereSensible_Id) FROM rgpd_registre.DonneeCaractereSensibleTraitements WHERE Traitement_Id = " & id & "), " &
                                    "(SELECT GROUP_CONCAT(SupportDonnee_Id) FROM rgpd_registre.SupportDonneeTraitements WHERE Traitement_Id = " & id & ")"))
    End Sub

    <Fact>
    Public Sub EditSavesTheRowAndKeepsOnlyPdfFiles()
        Dim jean = LogIn("jean.dupont", "agent1")
        Dim id = Creer(jean, Unique("Trt-"))
        Assert.Contains("Traitement enregistré", Text(Editer(jean, id, "Sauvegarder")))
        Assert.Equal("Modifié " & id & "	1	3	1	1	2	0", Sql("SELECT Nom, IdPersonneConcerne, IdDureeConservationDonnee, IdLegitimationPersonnel, IdLegitimationSensible, IdFinaliteDonnee, DonneeAJour FROM rgpd_registre.Traitement WHERE Id = " & id))
        ' The edit replaces the links rather than adding to them: 1,3 becomes 4.
        Assert.Equal("4", Sql("SELECT GROUP_CONCAT(DonneeCaracterePersonnel_Id) FROM rgpd_registre.DonneeCaracterePersonnelTraitements WHERE Traitement_Id = " & id))
        Assert.Equal("/AccesIllegitime/Edit/" & id, Editer(jean, id, "AccIll").Headers.Location?.OriginalString)

        Dim nomPdf = Unique("Trt-") & ".pdf"
        ' The file is written under the RGPD_APP folder, in the Informatique subfolder used by
        ' service 1.
        Dim disque = Path.Combine(Environment.GetEnvironmentVariable("RGPD_APP"), "Fichier", "Informatique", nomPdf)
        Assert.Equal("/Traitement/Edit/" & id, Editer(jean, id, "uploadFile", file:=(nomPdf, MakePdf("annexe"))).Headers.Location?.OriginalString)
        ' There is exactly one file row at this point, so the Split gives Id at index 0 and the
        ' stored Path at index 1.
        Dim fichier = Sql("SELECT Id, Path FROM rgpd_registre.Fichier WHERE IdTraitement = " & id).Split(vbTab)
        Assert.Equal("~/Fichier/Informatique/" & nomPdf, fichier(1))
        Assert.True(File.Exists(disque))
        Dim page = Text(GetPage(jean, "/Traitement/Edit/" & id))
        Assert.Contains("Fichier uploadé avec succès", page)
        Assert.Contains("/Traitement/OpenPDF?file=" & Uri.EscapeDataString(fichier(1)), page)
        ' OpenPDF answers with a redirect, and the served file is fetched from that redirect
        ' target.
        Dim ouvrir = GetPage(jean, "/Traitement/OpenPDF?file=" & Uri.EscapeDataString(fichier(1)))
        Assert.StartsWith("%PDF", Text(GetPage(jean, ouvrir.Headers.Location.OriginalString)))
        ' A .txt upload adds no row, so the count below stays at 1.
        Editer(jean, id, "uploadFile", file:=(Unique("Trt-") & ".txt", New Byte() {65, 66}))
        Assert.Equal("1", Sql("SELECT COUNT(*) FROM rgpd_registre.Fichier WHERE IdTraitement = " & id))
        ' DeleteDoc removes both the database row and the file on disk.
        GetPage(jean, "/Traitement/DeleteDoc?id=" & fichier(0) & "&idTrt=" & id)
        Assert.Equal("0", Sql("SELECT COUNT(*) FROM rgpd_registre.Fichier WHERE IdTraitement = " & id))
        Assert.False(File.Exists(disque))

        ' The DPO, of another service, edits too: the contact stays the treatment's service's.
        Dim dpo = LogIn("claire.petit", "dpo")
        Editer(dpo, id, "Sauvegarder", "avis DPO")
        Assert.Equal("avis DPO	Marie Martin", Sql("SELECT RemDPD, AgentContact FROM rgpd_registre.Traitement WHERE Id = " & id))
        ' In a service that has no contact, the edit is saved and keeps the contact the row had.
        Sql($"INSERT INTO rgpd_registre.Service (Libelle) VALUES ('Sans contact {id}'); UPDATE rgpd_registre.Traitement SET IdService = LAST_INSERT_ID() WHERE Id = {id}")
        Editer(dpo, id, "Sauvegarder", "second avis")
        Assert.Equal("second avis	Marie Martin", Sql("SELECT RemDPD, AgentContact FROM rgpd_registre.Traitement WHERE Id = " & id))
    End Sub

    <Fact>
    Public Sub DetailsValidationWorkflowByRole()
        Dim jean = LogIn("jean.dupont", "agent1")
        Dim id = Creer(jean, Unique("Trt-"))
        ' Reused after each step to read the four workflow flags as one tab-separated row.
        Dim flags = "SELECT ToModify, ToControlContact, ToControlDPD, IsValid FROM rgpd_registre.Traitement WHERE Id = " & id
        Dim agent = Text(GetPage(jean, "/Traitement/Details/" & id))
        Assert.Contains("Claire Petit", agent)
        Assert.DoesNotContain("name=""Valide""", agent)
        ' With no workflow button in the form, Test only redirects to the measures' details.
        Assert.Equal("/MesureTraitement/Details/" & id, Post(jean, "/Traitement/Test/" & id, {"RemContact", "", "RemDPD", "", "Msrprevue", "x"}).Headers.Location?.OriginalString)

        Dim marie = LogIn("marie.martin", "contact1")
        Assert.Contains("name=""Amodif""", Text(GetPage(marie, "/Traitement/Details/" & id)))
        ' Puts the row in the contact-control state directly in the database, because the agent
        ' has no button to get there.
        Sql("UPDATE rgpd_registre.Traitement SET ToModify = 0, ToControlContact = 1 WHERE Id = " & id)
        ' Amodif returns the row to ToModify = 1 and clears every control flag.
        Post(marie, "/Traitement/Test/" & id, {"RemContact", "à revoir", "RemDPD", "", "Amodif", "x"})
        Assert.Equal("1	0	0	0", Sql(flags))
        ' The contact's Valide passes the row to the DPO (ToControlDPD = 1) and redirects to the
        ' index, while ToModify stays 1.
        Assert.Equal("/Traitement/Index", Post(marie, "/Traitement/Test/" & id, {"RemContact", "ok", "RemDPD", "", "Valide", "x"}).Headers.Location?.OriginalString)
        Assert.Equal("1	0	1	0", Sql(flags))

        Dim dpo = LogIn("claire.petit", "dpo")
        Post(dpo, "/Traitement/Test/" & id, {"RemContact", "ok", "RemDPD", "conforme", "Valide", "x"})
        ' Replace inserts the two remark columns before " FROM", so the DPO's Valide is checked
        ' together with the saved remarks.
        Assert.Equal("1	0	0	1	ok	conforme", Sql(flags.Replace(" FROM", ", RemContact, RemDPD FROM")))
        Assert.Contains("name=""retourModif""", Text(GetPage(dpo, "/Traitement/Details/" & id)))
        ' retourModif withdraws the validation: IsValid goes back to 0.
        Post(dpo, "/Traitement/Test/" & id, {"RemContact", "ok", "RemDPD", "conforme", "retourModif", "x"})
        Assert.Equal("1	0	0	0", Sql(flags))
    End Sub
End Class
