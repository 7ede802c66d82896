Imports System.Diagnostics
Imports System.IO

''' <summary>The register's PDF export, read back with pdftotext.</summary>
Public Class ExportPDFTests

    ''' <summary>Posts the export form with one of its buttons and returns the text of the PDF sent back.</summary>
    Private Shared Function Export(client As HttpClient, button As String, tous As String, Optional service As String = "1", Optional extra As String() = Nothing) As String
        ' "tous" is posted twice, the chosen value then "false", as a checkbox is followed by its
        ' hidden field; extra pairs are appended.
        Dim res = Post(client, "/ExportPDF/Export", {"tous", tous, "tous", "false", "ListeService", service, "idService", service, button, "x"}.Concat(If(extra, {})).ToArray())
        ' An error or form page comes back as HTML, so this fails unless a PDF was returned.
        Assert.Equal("application/pdf", res.Content.Headers.ContentType?.MediaType)
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllBytes(file, res.Content.ReadAsByteArrayAsync().Result)
        ' pdftotext writes the text to standard output when given "-"; the output is read to its
        ' end before waiting, so a full pipe cannot block the process.
        Using p = Process.Start(New ProcessStartInfo("pdftotext", {file, "-"}) With {.RedirectStandardOutput = True})
            Dim pdfText = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            IO.File.Delete(file)
            Return pdfText
        End Using
    End Function

    <Fact>
    Public Sub ExportAllGivesEveryServiceToTheDpoAndTheirOwnToOthers()
        Dim jean = LogIn("jean.dupont", "agent1")
        Dim dpo = LogIn("claire.petit", "dpo")
        Dim a = Unique("Élèves à Noël "), b = Unique("Congés du personnel ")
        Dim idA = NewTraitement(jean, a)
        NewTraitement(LogIn("paul.durand", "agent2"), b)
        ' Only activity A is validated; B stays unvalidated.
        Post(dpo, "/Traitement/Test", {"id", idA, "Valide", "Valider"})
        Dim all = Export(dpo, "ExportAll", "true")
        Assert.Contains("Nom :" & a, all)
        Assert.Contains("Nom :" & b, all)
        Assert.Contains("Données personnelles manipulées", all)
        ' With "tous" false, only validated activities are exported: A but not B.
        Dim valid = Export(dpo, "ExportAll", "false")
        Assert.Contains(a, valid)
        Assert.DoesNotContain(b, valid)
        ' Jean gets only his own service's activities even when asking for all.
        Dim own = Export(jean, "ExportAll", "true")
        Assert.Contains(a, own)
        Assert.DoesNotContain(b, own)
    End Sub

    <Fact>
    Public Sub ExportOfOneServiceHoldsOnlyItsActivities()
        Dim a = Unique("Paie à l'Informatique "), b = Unique("Recrutement aux Ressources humaines ")
        NewTraitement(LogIn("jean.dupont", "agent1"), a)
        NewTraitement(LogIn("paul.durand", "agent2"), b)
        ' The DPO asks for service 2 and gets B only.
        Dim rh = Export(LogIn("claire.petit", "dpo"), "ExportAllByService", "true", "2")
        Assert.Contains("Nom :" & b, rh)
        Assert.DoesNotContain(a, rh)
        ' An agent asking for another service gets his own.
        Dim own = Export(LogIn("jean.dupont", "agent1"), "ExportAllByService", "true", "2")
        ' Jean asked for service 2 but gets his own service's activity A instead.
        Assert.Contains("Nom :" & a, own)
        Assert.DoesNotContain(b, own)
    End Sub

    <Fact>
    Public Sub ExportOfOneActivityAppendsThePagesOfItsPdfFiles()
        Dim jean = LogIn("jean.dupont", "agent1")
        Dim a = Unique("Fiche élève "), other = Unique("Autre fiche ")
        NewTraitement(jean, other)
        Dim id = NewTraitement(jean, a)
        Dim piece = Unique("PIECEJOINTE ")
        Post(jean, "/Traitement/Edit/" & id, {"id", id, "Nom", a, "IdPersonneConcerne", "1", "IdDureeConservationDonnee", "1", "IdLegitimationPersonnel", "1",
             "IdLegitimationSensible", "1", "IdFinaliteDonnee", "1", "DonneeAJour", "true", "uploadFile", "Envoyer"}, ("piece.pdf", MakePdf(piece)))
        ' ListeTrt picks the one activity; the text of the PDF uploaded above must show up in the
        ' export.
        Dim pdf = Export(jean, "ExportOneTrt", "false", extra:={"ListeTrt", id})
        Assert.Contains("Nom :" & a, pdf)
        Assert.Contains(piece, pdf)
        Assert.DoesNotContain(other, pdf)
        ' Another service's agent gets no PDF of it.
        Dim refused = Post(LogIn("paul.durand", "agent2"), "/ExportPDF/Export", {"tous", "false", "ListeService", "2", "idService", "2", "ListeTrt", id, "ExportOneTrt", "x"})
        ' The refused request gets an HTML page instead of a PDF.
        Assert.Equal("text/html", refused.Content.Headers.ContentType?.MediaType)
    End Sub

    <Fact>
    Public Sub ExportBetweenTwoDatesTakesTheActivitiesCreatedThenAndNothingWhenTheDatesAreReversed()
        Dim jean = LogIn("jean.dupont", "agent1")
        Dim recent = Unique("Créé aujourd'hui "), old = Unique("Créé en 2001 ")
        NewTraitement(jean, recent)
        Dim idOld = NewTraitement(jean, old)
        Sql($"UPDATE rgpd_registre.Traitement SET DateCrea = '2001-06-15 10:00:00' WHERE Id = {idOld}")
        ' From today to today takes the activity created now but not the one dated 2001.
        Dim today = Date.Today.ToString("yyyy-MM-dd")
        Dim pdf = Export(jean, "ExportBetweenDate", "true", extra:={"dateDebut", today, "dateFin", today})
        Assert.Contains("Nom :" & recent, pdf)
        Assert.DoesNotContain(old, pdf)
        ' The old activity is dated 2001-06-15 at 10:00 and is still found, so the end date's
        ' whole day counts.
        pdf = Export(jean, "ExportBetweenDate", "true", extra:={"dateDebut", "2001-06-01", "dateFin", "2001-06-15"})
        Assert.Contains("Nom :" & old, pdf)
        Assert.DoesNotContain(recent, pdf)
        ' The start date falls after the end date, so no PDF is expected.
        Dim reversed = Post(jean, "/ExportPDF/Export", {"tous", "true", "ListeService", "1", "idService", "1", "dateDebut", today, "dateFin", "2001-06-01", "ExportBetweenDate", "x"})
        Assert.Equal("text/html", reversed.Content.Headers.ContentType?.MediaType)
        ' The export form comes back, with its ExportBetweenDate button.
        Assert.Contains("name=""ExportBetweenDate""", Text(reversed))
    End Sub
End Class
