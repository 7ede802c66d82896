Imports System.Web.Mvc

Namespace Controllers_Incident
''' <summary>
''' Manages incident types: creation, bulk relabelling and deletion. Before a type is deleted, the
''' TypeIncident_Incident rows linking it to incidents are removed. Every action reads
''' Session("Usr") for its log line.
''' </summary>
Public Class TypeIncidentController
    Inherits System.Web.Mvc.Controller
    Private ctx As IncidentContext = New IncidentContext()
    Public Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Function Index() As ActionResult
        log.Info(Session("Usr").ToString & " :Navigation vers la page d'index d'un type d'incident.")

        Return View()
    End Function

    Function Details(id As Integer) As ActionResult
        log.Info(Session("Usr").ToString & " :Navigation vers la page de détail d'un incident. ID :" & id)
        Return View()
    End Function

    Function Create() As ActionResult
        log.Info(Session("Usr").ToString & " :Navigation vers la page de création d'un incident.")
        Return View()
    End Function

    ''' <summary>
    ''' When ModelState is invalid nothing is added, but the action still redirects to the
    ''' Traitement index just as it does after a save.
    ''' </summary>
    <HttpPost()>
    Function Create(_type As TypeIncident) As ActionResult
        Try
            log.Info(Session("Usr").ToString & " :Création d'un type d'incident :" & _type.Libelle)
            If ModelState.IsValid = True Then
                ctx.TypeIncident.Add(_type)
                ctx.SaveChanges()
            End If
            Return RedirectToAction("Index", "Traitement")
        Catch ex As Exception
            log.Fatal("Erreur lors de la création d'un type d'incident :" & _type.Libelle & Environment.NewLine & "Inner exception :" & Environment.NewLine & ex.InnerException?.ToString, ex)
            Return View()
        End Try
    End Function

    Function Edit() As ActionResult
        log.Info(Session("Usr").ToString & " :Navigation vers la page edition des types d'incidents.")
        Return View(ctx.TypeIncident.OrderBy(Function(x) x.Libelle).ToList())
    End Function

    ''' <summary>
    ''' Uses the same positional pairing as the place Edit: id(i) goes with Libelle(i). Empty labels
    ''' and unknown ids are skipped, and each change is saved at once.
    ''' </summary>
    <HttpPost()>
    Function Edit(id As Long(), ByVal Libelle As String()) As ActionResult
        Dim currentTypeIdentifiant As Integer = 0
        Dim typeChoisi As TypeIncident = Nothing
        log.Info(Session("Usr").ToString & " :Edition des lieux d'incident.")
        Try
            For i = 0 To id.Count - 1
                ' An id outside the Integer range makes CInt throw OverflowException, which is
                ' logged and returns the default view.
                currentTypeIdentifiant = CInt(id(i))
                typeChoisi = ctx.TypeIncident.FirstOrDefault(Function(x) x.Id = currentTypeIdentifiant)
                If String.IsNullOrEmpty(Libelle(i)) = False AndAlso typeChoisi IsNot Nothing Then
                    typeChoisi.Libelle = Libelle(i)
                    ctx.SaveChanges()
                End If
            Next
            Return RedirectToAction("Edit")
        Catch ex As Exception
            log.Fatal("Erreur lors de la mise à jour des lieux d'incidents." & Environment.NewLine & "Inner exception :" & Environment.NewLine & ex.InnerException?.ToString, ex)
            Return View()
        End Try
    End Function

    Function Delete() As ActionResult
        log.Info(Session("Usr").ToString & " :Navigation vers la page Suppression des types d'incidents.")
        Return View(ctx.TypeIncident.OrderBy(Function(x) x.Libelle).ToList())
    End Function

    ''' <summary>
    ''' Finds the incidents linked to the type, deletes those link rows and saves before deleting
    ''' the type itself, so no link row still names the removed Id.
    ''' </summary>
    <HttpPost()>
    Function Delete(_type As TypeIncident) As ActionResult
        Dim listAllIncident As List(Of Incident) = ctx.Incident.ToList
        Dim listIdTypeIncident As New List(Of Long)
        Dim listIdIncident As New List(Of Long)

        log.Info(Session("Usr").ToString & " :Suppression d'un type d'incident :" & _type.Libelle)
        Try
            For Each incidentCourant As Incident In listAllIncident
                For Each idTypeIncidentItem As TypeIncident_Incident In incidentCourant.TypeIncident_Incident
                    If idTypeIncidentItem.IdTypeIncident = _type.Id Then
                        ' listIdTypeIncident only ever receives _type.Id. The query below
                        ' therefore matches links whose type is this one and whose incident was
                        ' found in the scan.
                        listIdTypeIncident.Add(_type.Id)
                        listIdIncident.Add(incidentCourant.Id)
                    End If
                Next
            Next

            ctx.TypeIncident_Incident.RemoveRange(ctx.TypeIncident_Incident.Where(Function(x) listIdTypeIncident.Contains(x.IdTypeIncident) AndAlso listIdIncident.Contains(x.IdIncident)).ToList)
            ctx.SaveChanges()

            ' Removing through a Where filter needs no prior lookup: when no type has this Id,
            ' nothing is removed and the save still runs.
            ctx.TypeIncident.RemoveRange(ctx.TypeIncident.Where(Function(x) x.Id = _type.Id))
            ctx.SaveChanges()
            ' The flag is stored in the session before the redirect back to the type deletion
            ' page.
            Session("Supprime") = True
            Return RedirectToAction("Delete", "TypeIncident")
        Catch ex As Exception
            log.Fatal("Erreur lors de la suppression d'un type d'incident :" & _type.Libelle & Environment.NewLine & "Inner exception :" & Environment.NewLine & ex.InnerException?.ToString, ex)
            Return View()
        End Try
    End Function
End Class
End Namespace
