Imports System.Text.RegularExpressions

''' <summary>The three incident lists: TypeIncident, LieuIncident, CauseIncident (controller = table).</summary>
Public Class IncidentLookupTests
    ''' <summary>
    ''' Each test runs over all three lists; a list's name is both its controller path and its
    ''' table.
    ''' </summary>
    Private Shared ReadOnly Lists As String() = {"TypeIncident", "LieuIncident", "CauseIncident"}

    Private Shared Function Q(query As String) As String
        ' USE rgpd_incident makes the unqualified table names of these queries resolve in that
        ' database.
        Return Sql("USE rgpd_incident; " & query)
    End Function

    ''' <summary>Adds an entry through the Create page and returns its id.</summary>
    Private Shared Function Add(client As HttpClient, list As String) As String
        ' A unique label lets the SELECT below find exactly the row just created.
        Dim label = Unique(list & "-")
        Assert.Equal("/Traitement/Index", Post(client, $"/{list}/Create", {"Libelle", label}).Headers.Location?.OriginalString)
        Return Q($"SELECT Id FROM {list} WHERE Libelle = '{label}'")
    End Function

    <Fact>
    Public Sub CreateAddsAnEntryButNoEmptyOne()
        Dim client = LogIn("jean.dupont", "agent1")
        For Each list In Lists
            Assert.NotEqual("", Add(client, list))
            ' An empty label is posted; the check below demands that no row with an empty label
            ' exists afterwards.
            Post(client, $"/{list}/Create", {"Libelle", ""})
            Assert.Equal("0", Q($"SELECT COUNT(*) FROM {list} WHERE Libelle = ''"))
        Next
    End Sub

    <Fact>
    Public Sub EditRenamesEntriesOfTheWholeList()
        Dim client = LogIn("jean.dupont", "agent1")
        For Each list In Lists
            Dim id = Add(client, list)
            ' The page's whole list posted back, with this entry renamed.
            Dim fields As New List(Of String)
            ' Each match reads one row of the edit page: a hidden id followed by its label's text
            ' input.
            For Each m As Match In Regex.Matches(Text(GetPage(client, $"/{list}/Edit")), "name=""id"" value=""(\d+)"" /><input type=""text"" name=""Libelle"" value=""([^""]*)""")
                ' Every row is posted back with its current label, except the new entry, which is
                ' renamed.
                fields.AddRange({"id", m.Groups(1).Value, "Libelle", If(m.Groups(1).Value = id, "Renommé " & id, m.Groups(2).Value)})
            Next
            ' The other rows' labels are taken before the post, to check that the edit leaves them
            ' unchanged.
            Dim before = Q($"SELECT GROUP_CONCAT(Libelle ORDER BY Id) FROM {list} WHERE Id <> {id}")
            Assert.Equal($"/{list}/Edit", Post(client, $"/{list}/Edit", fields.ToArray()).Headers.Location?.OriginalString)
            Assert.Equal("Renommé " & id, Q($"SELECT Libelle FROM {list} WHERE Id = {id}"))
            Assert.Equal(before, Q($"SELECT GROUP_CONCAT(Libelle ORDER BY Id) FROM {list} WHERE Id <> {id}"))
        Next
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheEntryAndUnlinksOrMovesItsIncidents()
        Dim client = LogIn("jean.dupont", "agent1")
        Dim ids = Lists.ToDictionary(Function(l) l, Function(l) Add(client, l))
        ' An incident pointing at the new lieu and cause; LAST_INSERT_ID in the same batch returns
        ' its id.
        Dim incident = Q($"INSERT INTO Incident (Nom, DateCreation, DateConstat, IsInfoPersConcerne, IsInfoAutorite, IdLieuIncident, IdCauseIncident, IdAgent, IdService) " &
                         $"VALUES ('Lookup-{Guid.NewGuid():N}', CURDATE(), CURDATE(), 0, 0, {ids("LieuIncident")}, {ids("CauseIncident")}, 1, 1); SELECT LAST_INSERT_ID()")
        Q($"INSERT INTO TypeIncident_Incident (IdIncident, IdTypeIncident) VALUES ({incident}, {ids("TypeIncident")})")
        ' Lieu and cause move to the first other entry by label.
        Dim newLieu = Q($"SELECT Id FROM LieuIncident WHERE Id <> {ids("LieuIncident")} ORDER BY Libelle LIMIT 1")
        ' Computed before any deletion, while the entries to delete still exist.
        Dim newCause = Q($"SELECT Id FROM CauseIncident WHERE Id <> {ids("CauseIncident")} ORDER BY Libelle LIMIT 1")
        For Each list In Lists
            Assert.Equal($"/{list}/Delete", Post(client, $"/{list}/Delete", {"Id", ids(list)}).Headers.Location?.OriginalString)
            Assert.Equal("0", Q($"SELECT COUNT(*) FROM {list} WHERE Id = {ids(list)}"))
            ' The success message appears on the first load after the delete and is gone on the
            ' next.
            Assert.Contains("class=""succes""", Text(GetPage(client, $"/{list}/Delete")))
            Assert.DoesNotContain("class=""succes""", Text(GetPage(client, $"/{list}/Delete")))
        Next
        ' The query's columns come back separated by tabs: the new lieu, the new cause and no type
        ' links left.
        Assert.Equal($"{newLieu}{vbTab}{newCause}{vbTab}0", Q($"SELECT IdLieuIncident, IdCauseIncident, (SELECT COUNT(*) FROM TypeIncident_Incident WHERE IdIncident = {incident}) FROM Incident WHERE Id = {incident}"))
    End Sub
End Class
