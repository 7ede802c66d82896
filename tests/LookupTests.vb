Imports System.Text.RegularExpressions

''' <summary>
''' The twelve lookup lists of the register: add an entry, edit the whole list, delete an entry
''' (also one that a processing activity uses). Each list's table has the controller's name.
''' </summary>
Public Class LookupTests
    ''' <summary>
    ''' Every test loops over this array in this order, building both the routes /{list}/Action and
    ''' the queries on rgpd_registre.{list} from the same string.
    ''' </summary>
    Private Shared ReadOnly Lists As String() = {"DonneeCaracterePersonnel", "DonneeCaractereSensible", "SupportDonnee",
        "PersonneConcernee", "DureeConservationDonnee", "FinaliteDonnee", "LegitimationCaracterePersonnel",
        "LegitimationCaractereSensible", "SourceMenace", "SourceRisque", "Gravite", "Vraisemblance"}

    ''' <summary>Posts the form of a page with the anti-forgery token the page holds, as a browser does.</summary>
    Private Shared Function PostForm(client As HttpClient, path As String, fields As String()) As HttpResponseMessage
        ' The GET comes first so the token belongs to the current session. The regex needs name,
        ' type and value in that order, and the token is prepended to the caller's fields.
        Dim token = Regex.Match(Text(GetPage(client, path)), "name=""__RequestVerificationToken"" type=""hidden"" value=""([^""]*)""").Groups(1).Value
        Return Post(client, path, {"__RequestVerificationToken", token}.Concat(fields).ToArray())
    End Function

    ''' <summary>Adds an entry through the list's Create page and returns its id.</summary>
    Private Shared Function Add(client As HttpClient, list As String, label As String, Optional tooltip As String = "") As String
        ' A successful create redirects back to the Create page itself, which is where the
        ' one-time confirmation then appears.
        Dim res = PostForm(client, $"/{list}/Create", {"Libelle", label, "Tooltip", tooltip})
        Assert.Equal($"/{list}/Create", res.Headers.Location?.OriginalString)
        ' The id is found by label, so labels must be unique per list; the Unique tag makes them
        ' so.
        Return Sql($"SELECT Id FROM rgpd_registre.{list} WHERE Libelle = '{label}'")
    End Function

    <Fact>
    Public Sub AddAnEntryButNotTheSameLabelTwiceNorAnEmptyOne()
        Dim client = LogIn("jean.dupont", "agent1")
        ' One tag per run keeps labels and tooltips apart from earlier runs and lets the final
        ' count find any row this test could have made.
        Dim tag = Unique("")
        For Each list In Lists
            Dim label = $"Ajout {tag} {list}"
            Add(client, list, label, "Une description")
            ' The confirmation shows only on the first GET after the redirect; the second GET no
            ' longer has it.
            Assert.Contains("L'entrée a été ajoutée.", Text(GetPage(client, $"/{list}/Create")))
            Assert.DoesNotContain("L'entrée a été ajoutée.", Text(GetPage(client, $"/{list}/Create")))
            ' A duplicate label gets the form back with a message instead of a redirect.
            Assert.Contains("déjà défini", Text(PostForm(client, $"/{list}/Create", {"Libelle", label, "Tooltip", ""})))
            ' Gravite and Vraisemblance have no Required label: an empty one fails in the action, without a message.
            Dim empty = Text(PostForm(client, $"/{list}/Create", {"Libelle", "", "Tooltip", tag}))
            If list <> "Gravite" AndAlso list <> "Vraisemblance" Then Assert.Contains("field-validation-error", empty)
            ' A count of 1 covers both refusals: the duplicate added no second row, and the empty
            ' label, marked by the tag in its tooltip, added none.
            Assert.Equal("1", Sql($"SELECT COUNT(*) FROM rgpd_registre.{list} WHERE Libelle = '{label}' OR Tooltip = '{tag}'"))
        Next
    End Sub

    <Fact>
    Public Sub EditRenamesEntriesAndChangesTheirDescriptions()
        Dim client = LogIn("jean.dupont", "agent1")
        Dim tag = Unique("")
        For Each list In Lists
            ' a has no tooltip and b starts with Ancienne, so the edit changes both descriptions
            ' but renames only a.
            Dim a = Add(client, list, $"Edit {tag} {list}")
            Dim b = Add(client, list, $"Autre {tag} {list}", "Ancienne")
            ' The Edit page lists each entry with a hidden id input, a among them.
            Assert.Contains($"name=""id"" value=""{a}""", Text(GetPage(client, $"/{list}/Edit")))
            ' An entry deleted meanwhile (the first id) is passed over.
            Dim res = PostForm(client, $"/{list}/Edit", {"id", Sql($"SELECT MAX(Id) + 1 FROM rgpd_registre.{list}"), "Libelle", "Supprimée", "Tooltip", "",
                                                         "id", a, "Libelle", $"Renommé {tag} {list}", "Tooltip", "Description A",
                                                         "id", b, "Libelle", $"Autre {tag} {list}", "Tooltip", "Description B"})
            ' The whole list is posted as repeated id, Libelle, Tooltip triples that are matched
            ' by position. The first id is one past the current maximum, and the action still
            ' redirects to Edit.
            Assert.Equal($"/{list}/Edit", res.Headers.Location?.OriginalString)
            ' Ordering by Id puts a before b because a was added first, and each line joins label
            ' and tooltip with a bar.
            Assert.Equal($"Renommé {tag} {list}|Description A{vbLf}Autre {tag} {list}|Description B",
                         Sql($"SELECT CONCAT(Libelle, '|', Tooltip) FROM rgpd_registre.{list} WHERE Id IN ({a}, {b}) ORDER BY Id"))
        Next
    End Sub

    <Fact>
    Public Sub DeletingAnEntryUnlinksItOrMovesItsProcessingsToAnother()
        Dim client = LogIn("jean.dupont", "agent1")
        Dim tag = Unique("")
        ' Each list gets one fresh entry, and the dictionary maps the list name to the new id.
        Dim ids = Lists.ToDictionary(Function(l) l, Function(l) Add(client, l, $"Suppr {tag} {l}"))
        ' A processing activity using the entries, and its unauthorised-access risk using the last four.
        Post(client, "/Traitement/Create", {"Nom", $"Trt {tag}", "DonneePers", ids("DonneeCaracterePersonnel"),
             "donneeSens", ids("DonneeCaractereSensible"), "SupportDonnee", ids("SupportDonnee"),
             "PersonneConcernee", ids("PersonneConcernee"), "DureeConservationDonnee", ids("DureeConservationDonnee"),
             "LegitimationCaracterePersonnel", ids("LegitimationCaracterePersonnel"),
             "LegitimationCaractereSensible", ids("LegitimationCaractereSensible"), "FinaliteDonnee", ids("FinaliteDonnee"),
             "DonneeAJour", "false"})
        ' The activity is found by its tagged name, since the create post is not checked.
        Dim trt = Sql($"SELECT Id FROM rgpd_registre.traitement WHERE Nom = 'Trt {tag}'")
        ' The risk row is written directly in SQL. LAST_INSERT_ID puts the new accesillegitime id
        ' in @a, the activity is pointed at it, and both source link tables reference it.
        Sql($"USE rgpd_registre; INSERT INTO accesillegitime (IdGravite, IdVraisemblance) VALUES ({ids("Gravite")}, {ids("Vraisemblance")});
             SET @a = LAST_INSERT_ID(); UPDATE traitement SET IdAccesIll = @a WHERE Id = {trt};
             INSERT INTO sourcemenaceaccesillegitimes VALUES ({ids("SourceMenace")}, @a); INSERT INTO sourcerisqueaccesillegitimes VALUES ({ids("SourceRisque")}, @a)")
        ' links sums the rows in the five many-to-many tables tying this activity or its risk to
        ' an entry: three data-side tables and the two source tables.
        Dim links = $"USE rgpd_registre; SELECT (SELECT COUNT(*) FROM donneecaracterepersonneltraitements WHERE Traitement_Id = {trt})
            + (SELECT COUNT(*) FROM donneecaracteresensibletraitements WHERE Traitement_Id = {trt}) + (SELECT COUNT(*) FROM supportdonneetraitements WHERE Traitement_Id = {trt})
            + (SELECT COUNT(*) FROM sourcemenaceaccesillegitimes s JOIN traitement t ON t.IdAccesIll = s.AccesIllegitime_Id WHERE t.Id = {trt})
            + (SELECT COUNT(*) FROM sourcerisqueaccesillegitimes s JOIN traitement t ON t.IdAccesIll = s.AccesIllegitime_Id WHERE t.Id = {trt})"
        ' Five means exactly one link in each of those tables.
        Assert.Equal("5", Sql(links))

        ' A post that does not come from the page (without its anti-forgery token) deletes nothing.
        Post(client, "/SupportDonnee/Delete", {"Id", ids("SupportDonnee"), "Libelle", $"Suppr {tag} SupportDonnee"})
        ' The entry survives the post that had no token.
        Assert.Equal("1", Sql($"SELECT COUNT(*) FROM rgpd_registre.SupportDonnee WHERE Id = {ids("SupportDonnee")}"))
        For Each list In Lists
            ' Delete sends Id and Libelle as the page's form does, with a token taken from the
            ' Delete page.
            Dim res = PostForm(client, $"/{list}/Delete", {"Id", ids(list), "Libelle", $"Suppr {tag} {list}"})
            Assert.Equal($"/{list}/Delete", res.Headers.Location?.OriginalString)
            ' As on Create, the confirmation appears on the page the redirect leads to.
            Assert.Contains("L'entrée a été supprimée.", Text(GetPage(client, $"/{list}/Delete")))
            Assert.Equal("0", Sql($"SELECT COUNT(*) FROM rgpd_registre.{list} WHERE Id = {ids(list)}"))
        Next
        ' The links to the lists of several entries are removed; the others move to the first remaining entry by label.
        Assert.Equal("0", Sql(links))
        ' For each single-valued link, the expected id is the first remaining entry by label,
        ' built as one subquery per table.
        Dim firsts = String.Join(", ", {"personneconcernee", "dureeconservationdonnee", "legitimationcaracterepersonnel", "legitimationcaracteresensible", "finalitedonnee", "gravite", "vraisemblance"}.
                                    Select(Function(t) $"(SELECT Id FROM {t} ORDER BY Libelle LIMIT 1)"))
        ' The activity's five fields and its risk's gravity and likelihood are joined in the same
        ' order as the expected ids and compared as one comma-separated line.
        Assert.Equal(Sql($"USE rgpd_registre; SELECT CONCAT_WS(',', {firsts})"),
                     Sql($"USE rgpd_registre; SELECT CONCAT_WS(',', t.IdPersonneConcerne, t.IdDureeConservationDonnee, t.IdLegitimationPersonnel,
                          t.IdLegitimationSensible, t.IdFinaliteDonnee, a.IdGravite, a.IdVraisemblance) FROM traitement t JOIN accesillegitime a ON a.Id = t.IdAccesIll WHERE t.Id = {trt}"))
    End Sub
End Class
