Imports System.IO
Imports System.Text.Json
Imports System.Text.RegularExpressions

Public Class IncidentTests

    ''' <summary>
    ''' Prefixes every query with the incident database, so the Sql helper's results use the same
    ''' shape as everywhere else: tab between columns and line feed between rows.
    ''' </summary>
    Private Shared Function Q(query As String) As String
        Return Sql("USE rgpd_incident; " & query)
    End Function

    ''' <summary>The incident form's fields as a user fills them in, hidden ones taken from the page.</summary>
    Private Shared Function Form(client As HttpClient, path As String, nom As String, ParamArray extra As String()) As String()
        ' The page is fetched first because the agent, service and creation date exist only in its
        ' hidden inputs. The regex needs the attributes in exactly the order name, type, value,
        ' and a missing input gives an empty value rather than an error.
        Dim page = Text(GetPage(client, path))
        Dim hidden = Function(n As String) Regex.Match(page, "name=""" & n & """ type=""hidden"" value=""([^""]*)""").Groups(1).Value
        ' Place and cause take the lowest ids of their tables, and both information flags are
        ' false. Extra pairs go after these, so a repeated key such as typeIncident reaches the
        ' action as several values.
        Return {"Nom", nom, "IdAgent", hidden("IdAgent"), "IdService", hidden("IdService"), "DateCreation", hidden("DateCreation"),
                "DateConstat", "2026-01-10", "IdLieuIncident", Q("SELECT MIN(Id) FROM LieuIncident"),
                "IdCauseIncident", Q("SELECT MIN(Id) FROM CauseIncident"), "IsInfoPersConcerne", "false", "IsInfoAutorite", "false"}.Concat(extra).ToArray()
    End Function

    ''' <summary>Declares an incident (types: the "autre" one with its text) and returns its id.</summary>
    Private Shared Function Declarer(client As HttpClient, nom As String, Optional pdf As (String, Byte())? = Nothing) As String
        ' Declared incidents always use the autre type with a text built from the name. The
        ' optional file tuple goes straight to Post, so without one the incident has no
        ' attachment.
        Dim res = Post(client, "/Incident/Create", Form(client, "/Incident/Create", nom, "typeIncident", AutreType(), "txtAutre", "précision " & nom), pdf)
        ' A successful create redirects to the processing register index, and any other answer
        ' fails here before the id lookup.
        Assert.Equal("/Traitement/Index", res.Headers.Location?.OriginalString)
        ' The id is read back by name, so each caller must pass a name that is not already in the
        ' table.
        Return Q($"SELECT Id FROM Incident WHERE Nom = '{nom}'")
    End Function

    ''' <summary>
    ''' The first type by id whose label contains autre is the one that carries a free text.
    ''' </summary>
    Private Shared Function AutreType() As String
        Return Q("SELECT Id FROM TypeIncident WHERE Libelle LIKE '%autre%' ORDER BY Id LIMIT 1")
    End Function

    <Fact>
    Public Sub CreateStoresTheIncidentItsTypesAndItsPdf()
        Dim client = LogIn("jean.dupont", "agent1")
        ' other is the lowest type id, so it sorts first in the link rows checked below.
        Dim nom = Unique("Incident-"), other = Q("SELECT MIN(Id) FROM TypeIncident")
        Dim fields = Form(client, "/Incident/Create", nom, "typeIncident", other, "typeIncident", AutreType(), "txtAutre", "clé USB")
        Dim res = Post(client, "/Incident/Create", fields, (nom & ".pdf", MakePdf(nom)))
        Assert.Equal("/Traitement/Index", res.Headers.Location?.OriginalString)
        ' The join checks the agent and service ids of 1 and checks that the file record's path is
        ' the upload name under ~/FichierIncident. An empty result means no matching incident
        ' exists.
        Dim id = Q($"SELECT i.Id FROM Incident i JOIN FichierIncident f ON f.Id = i.IdFichierIncident WHERE i.Nom = '{nom}' AND i.IdAgent = 1 AND i.IdService = 1 AND f.Path = '~/FichierIncident/{nom}.pdf'")
        Assert.NotEqual("", id)
        ' The type sent without text stores NULL in TxtAutre, while the autre type keeps the text
        ' posted with it, one row per type.
        Assert.Equal($"{other}{vbTab}NULL{vbLf}{AutreType()}{vbTab}clé USB", Q($"SELECT IdTypeIncident, TxtAutre FROM TypeIncident_Incident WHERE IdIncident = {id} ORDER BY IdTypeIncident"))
        ' The stored bytes are read from the app folder, which is located through the RGPD_APP
        ' environment variable, and must equal the uploaded PDF.
        Assert.Equal(MakePdf(nom), File.ReadAllBytes(Path.Combine(Environment.GetEnvironmentVariable("RGPD_APP"), "FichierIncident", nom & ".pdf")))
        ' A second file of the same name, its extension in capitals, is renamed; a server page is not kept.
        Dim twice = Unique("Rapport-") & ".PDF"
        Declarer(client, Unique("Incident-"), (twice, MakePdf("1")))
        Dim second = Declarer(client, Unique("Incident-"), (twice, MakePdf("2")))
        ' For a first upload named R.PDF, the second incident's file is expected as R_(1).PDF,
        ' with the suffix placed before the capital extension.
        Assert.Equal(twice.Replace(".PDF", "_(1).PDF"), Q($"SELECT f.Nom FROM Incident i JOIN FichierIncident f ON f.Id = i.IdFichierIncident WHERE i.Id = {second}"))
        Dim page = Unique("page-")
        ' The incident is still created with an .aspx attachment, but its file link stays NULL,
        ' which IFNULL turns into a string that can be compared.
        Assert.Equal("NULL", Q($"SELECT IFNULL(IdFichierIncident, 'NULL') FROM Incident WHERE Id = {Declarer(client, page, (page & ".aspx", MakePdf(page)))}"))
        Assert.False(File.Exists(Path.Combine(Environment.GetEnvironmentVariable("RGPD_APP"), "FichierIncident", page & ".aspx")))

        ' An empty name is refused without a redirect: the form comes back with status 200 and an
        ' error by the Intitulé field.
        Dim refused = Post(client, "/Incident/Create", Form(client, "/Incident/Create", ""))
        Assert.Equal(HttpStatusCode.OK, refused.StatusCode)
        Assert.Matches("field-validation-error[^>]*>[^<]*Intitulé", Text(refused))
    End Sub

    <Fact>
    Public Sub EditReplacesTheTypesAndKeepsOrReplacesTheFile()
        Dim client = LogIn("jean.dupont", "agent1")
        ' fileId is the record created by the first upload, and the edit without a file below must
        ' keep it.
        Dim nom = Unique("Incident-"), id = Declarer(client, nom, (nom & ".pdf", MakePdf(nom)))
        Dim fileId = Q($"SELECT IdFichierIncident FROM Incident WHERE Id = {id}")
        Dim path = $"/Incident/Edit/{id}"
        ' The edit page links the current file through Download, with its virtual path URL-encoded
        ' in param.
        Assert.Contains("Download?param=~%2FFichierIncident%2F" & nom & ".pdf", Text(GetPage(client, path)))
        Dim other = Q("SELECT MIN(Id) FROM TypeIncident")

        ' Posting only the lowest type replaces the earlier autre link. The join then yields a
        ' single line, proving that one type row remains and the file id is unchanged.
        Assert.Equal("/Traitement/Index", Post(client, path, Form(client, path, nom & " bis", "typeIncident", other)).Headers.Location?.OriginalString)
        Assert.Equal($"{nom} bis{vbTab}{fileId}{vbTab}{other}", Q($"SELECT i.Nom, i.IdFichierIncident, t.IdTypeIncident FROM Incident i JOIN TypeIncident_Incident t ON t.IdIncident = i.Id WHERE i.Id = {id}"))

        ' A file sent on edit replaces the link to the old one, while the name is set back to nom.
        Post(client, path, Form(client, path, nom, "typeIncident", other), (nom & "-v2.pdf", MakePdf("v2")))
        Assert.Equal(nom & "-v2.pdf", Q($"SELECT f.Nom FROM Incident i JOIN FichierIncident f ON f.Id = i.IdFichierIncident WHERE i.Id = {id}"))
    End Sub

    <Fact>
    Public Sub DetailsShowsTheIncident()
        Dim client = LogIn("jean.dupont", "agent1")
        Dim nom = Unique("Incident-"), id = Declarer(client, nom, (nom & ".pdf", MakePdf(nom)))
        Dim page = Text(GetPage(client, $"/Incident/Details/{id}"))
        ' Place and cause are the first by id, which are the ones Form picks with MIN. The date is
        ' shown day first, and the autre type's label is followed by its text.
        For Each shown In {nom, "10/01/2026", Q("SELECT Libelle FROM LieuIncident ORDER BY Id LIMIT 1"), Q("SELECT Libelle FROM CauseIncident ORDER BY Id LIMIT 1"),
                           Q($"SELECT Libelle FROM TypeIncident WHERE Id = {AutreType()}") & " : précision " & nom, $">{nom}.pdf</a>"}
            Assert.Contains(shown, page)
        Next
    End Sub

    <Fact>
    Public Sub DownloadReturnsThePdfButNothingOutsideItsFolder()
        Dim client = LogIn("jean.dupont", "agent1")
        Dim nom = Unique("Incident-")
        Declarer(client, nom, (nom & ".pdf", MakePdf(nom)))
        ' EscapeDataString turns the slashes of the virtual path into %2F, so it travels as a
        ' single query value.
        Dim res = GetPage(client, "/Incident/Download?param=" & Uri.EscapeDataString($"~/FichierIncident/{nom}.pdf"))
        Assert.Equal(MakePdf(nom), res.Content.ReadAsByteArrayAsync().Result)
        ' Content-Disposition may quote the file name, so quotes are trimmed before comparing.
        Assert.Equal(nom & ".pdf", res.Content.Headers.ContentDisposition.FileName.Trim(""""c))
        ' A file outside the folder and a path that climbs out of it with .. must both answer 404.
        For Each outside In {"~/Web.config", "~/FichierIncident/../Web.config"}
            Assert.Equal(HttpStatusCode.NotFound, GetPage(client, "/Incident/Download?param=" & Uri.EscapeDataString(outside)).StatusCode)
        Next
    End Sub

    <Fact>
    Public Sub IndexListsOwnIncidentsOrAllOrOneServicesForTheDpo()
        ' Each account gets its own client and session: two agents and the DPO.
        Dim jean = LogIn("jean.dupont", "agent1"), paul = LogIn("paul.durand", "agent2"), dpo = LogIn("claire.petit", "dpo")
        Dim mine = Unique("Incident-"), his = Unique("Incident-")
        Declarer(jean, mine)
        Declarer(paul, his)
        ' The body is a JSON string holding the JSON array: parsed twice; rows as "name|agent|service".
        Dim rows = Function(client As HttpClient, path As String) JsonDocument.Parse(JsonSerializer.Deserialize(Of String)(Text(GetPage(client, path)))).RootElement.EnumerateArray().
            Select(Function(r) r.GetProperty("NomIncident").GetString() & "|" & r.GetProperty("AgentEncodeur").GetString() & "|" & r.GetProperty("Service").GetString()).ToList()
        ' The DPO's list is read twice, once unfiltered and once with idService=2.
        Dim jeans = rows(jean, "/Incident/Index"), all = rows(dpo, "/Incident/Index"), rh = rows(dpo, "/Incident/Index?idService=2")
        ' Each row joins the incident name, the encoding agent's display name and the service
        ' name, so these checks also cover both joins.
        Assert.Contains(mine & "|Jean Dupont|Informatique", jeans)
        ' The agent's own list must exclude the other agent's incident.
        Assert.DoesNotContain(jeans, Function(r) r.StartsWith(his))
        Assert.Contains(mine & "|Jean Dupont|Informatique", all)
        Assert.Contains(his & "|Paul Durand|Ressources humaines", all)
        ' The idService filter keeps the second agent's incident and drops the first agent's.
        Assert.Contains(his & "|Paul Durand|Ressources humaines", rh)
        Assert.DoesNotContain(rh, Function(r) r.StartsWith(mine))
    End Sub
End Class
