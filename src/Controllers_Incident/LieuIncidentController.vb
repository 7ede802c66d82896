Imports System.Web.Mvc

Namespace Controllers_Incident
''' <summary>
''' Manages incident places through IncidentContext. It creates places, relabels several at once and
''' deletes them. Before a delete, every incident that uses the place is moved to another place.
''' Each action logs the user name from Session("Usr"), so the session must hold that value before
''' any action runs; outside a Try, a missing value stops the action with an exception.
''' </summary>
Public Class LieuIncidentController
    Inherits System.Web.Mvc.Controller
    ''' <summary>
    ''' One context per controller instance: entities loaded or changed during an action are tracked
    ''' here until SaveChanges writes them.
    ''' </summary>
    Private ctx As IncidentContext = New IncidentContext()
    ''' <summary>
    ''' The logger is named after this controller type and shared by all its instances.
    ''' </summary>
    Public Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Function Index() As ActionResult
        log.Info(Session("Usr").ToString & " :Navigation vers l'index des lieux d'un incident.")
        Return View()
    End Function

    Function Details(id As Integer) As ActionResult
        log.Info(Session("Usr").ToString & " :Navigation vers le détail d'un lieu d'incident. ID :" & id)
        Return View()
    End Function

    Function Create() As ActionResult
        log.Info(Session("Usr").ToString & " :Navigation vers la création d'un nouveau lieu d'incident.")
        Return View()
    End Function


    ''' <summary>
    ''' Outcomes differ: an invalid model returns the form with the posted place, a save redirects
    ''' to the Traitement index, and any exception returns the default view without a model.
    ''' </summary>
    <HttpPost()>
    Function Create(lieu As LieuIncident) As ActionResult
        Try
            log.Info(Session("Usr").ToString & " :Création d'un nouveau lieu d'incident :" & lieu.Libelle)
            If (ModelState.IsValid) Then
                ctx.LieuIncident.Add(lieu)
                ctx.SaveChanges()
            Else
                log.Error("Le modèle n'est pas correct.")
                Return View(lieu)
            End If

            Return RedirectToAction("Index", "Traitement")
        Catch ex As Data.Entity.Validation.DbEntityValidationException
            ' Builds one header per invalid entity, followed by each failing property and its
            ' message, all on one line for the fatal log.
            Dim exceptionMessage As String = String.Empty
            For Each eve In ex.EntityValidationErrors
                exceptionMessage += "Entity of type  " & eve.Entry.Entity.GetType().Name & "  in state  " & eve.Entry.State & " has the following validation errors:"
                For Each ve In eve.ValidationErrors

                    exceptionMessage += "- Property:  " & ve.PropertyName & ", Error:  " & ve.ErrorMessage & " "
                Next

            Next


            log.Fatal(exceptionMessage, ex)
            Return View()
        Catch ex As Exception
            ' ex.InnerException?.ToString yields Nothing when there is no inner exception, so the
            ' logged message then ends after its header.
            log.Fatal("Erreur lors de la création d'un nouveau lieu d'incident :" & lieu.Libelle & Environment.NewLine & "Inner exception :" & Environment.NewLine & ex.InnerException?.ToString, ex)
            Return View()
        End Try

    End Function

    Function Edit() As ActionResult
        log.Info(Session("Usr").ToString & " :Navigation vers la page Edit des lieux d'incidents.")
        ' Places are listed sorted by label, and the POST Edit receives the edited rows back as
        ' two parallel arrays.
        Return View(ctx.LieuIncident.OrderBy(Function(x) x.Libelle).ToList())
    End Function

    ''' <summary>
    ''' id(i) is paired with Libelle(i) by position. A row is left untouched when its label is empty
    ''' or no place has that id.
    ''' </summary>
    <HttpPost()>
    Function Edit(id As Long(), ByVal Libelle As String()) As ActionResult
        Dim idLieu As Integer = 0
        Dim lieuChoisi As LieuIncident = Nothing
        log.Info(Session("Usr").ToString & " :Edition des lieux d'incident.")
        Try
            For i = 0 To id.Count - 1
                ' CInt throws OverflowException for an id beyond the Integer range, and the
                ' general handler below catches it and returns the default view.
                idLieu = CInt(id(i))
                lieuChoisi = ctx.LieuIncident.FirstOrDefault(Function(x) x.Id = idLieu)
                If String.IsNullOrEmpty(Libelle(i)) = False AndAlso lieuChoisi IsNot Nothing Then
                    lieuChoisi.Libelle = Libelle(i)
                    ' Saving inside the loop means rows already processed stay saved if a later
                    ' row fails.
                    ctx.SaveChanges()
                End If
            Next
            Return RedirectToAction("Edit")
        Catch ex As Data.Entity.Validation.DbEntityValidationException
            Dim exceptionMessage As String = String.Empty
            For Each eve In ex.EntityValidationErrors
                exceptionMessage += "Entity of type  " & eve.Entry.Entity.GetType().Name & "  in state  " & eve.Entry.State & " has the following validation errors:"
                For Each ve In eve.ValidationErrors

                    exceptionMessage += "- Property:  " & ve.PropertyName & ", Error:  " & ve.ErrorMessage & " "
                Next

            Next


            log.Fatal(exceptionMessage, ex)
            Return View()
        Catch ex As Exception
            log.Fatal("Erreur lors de l'édition des lieux d'incident." & Environment.NewLine & "Inner exception :" & ex.InnerException?.ToString, ex)
            Return View()
        End Try

    End Function

    Function Delete() As ActionResult
        log.Info(Session("Usr").ToString & " :Navigation vers la page de suppression des lieux d'incidents.")
        ' The same label-sorted list as Edit, so the first entry here is also the default target
        ' used when a delete reassigns incidents.
        Return View(ctx.LieuIncident.OrderBy(Function(x) x.Libelle).ToList())
    End Function

    ''' <summary>
    ''' Each incident that references the place is given another place before the place is removed,
    ''' so no incident keeps the deleted Id.
    ''' </summary>
    <HttpPost()>
    Function Delete(lieu As LieuIncident) As ActionResult
        log.Info(Session("Usr").ToString & " :Suppression d'un lieu d'incident :" & lieu.Libelle)
        Dim IncidentAll As List(Of Incident) = ctx.Incident.ToList
        Try
            For Each incidentCourant In IncidentAll
                If incidentCourant.IdLieuIncident = lieu.Id Then
                    ' The target is the first place by label, or the second when the deleted place
                    ' is itself first. With places Atelier, Bureau and Quai, deleting Atelier
                    ' moves its incidents to Bureau, and deleting Quai moves them to Atelier.
                    If ctx.LieuIncident.OrderBy(Function(x) x.Libelle).ToList.Item(0).Id = lieu.Id Then
                        incidentCourant.IdLieuIncident = ctx.LieuIncident.OrderBy(Function(x) x.Libelle).ToList.Item(1).Id
                    Else
                        incidentCourant.IdLieuIncident = ctx.LieuIncident.OrderBy(Function(x) x.Libelle).ToList.Item(0).Id
                    End If
                    ctx.SaveChanges()
                End If
            Next
            ' The place is reloaded by Id, because the posted lieu is built by model binding and
            ' not loaded through ctx.
            ctx.LieuIncident.Remove(ctx.LieuIncident.FirstOrDefault(Function(x) x.Id = lieu.Id))
            ctx.SaveChanges()
            ' The flag is stored in the session before the redirect back to the deletion page.
            Session("Supprime") = True
            Return RedirectToAction("Delete", "LieuIncident")
        Catch ex As Data.Entity.Validation.DbEntityValidationException
            Dim exceptionMessage As String = String.Empty
            For Each eve In ex.EntityValidationErrors
                exceptionMessage += "Entity of type  " & eve.Entry.Entity.GetType().Name & "  in state  " & eve.Entry.State & " has the following validation errors:"
                For Each ve In eve.ValidationErrors

                    exceptionMessage += "- Property:  " & ve.PropertyName & ", Error:  " & ve.ErrorMessage & " "
                Next

            Next


            log.Fatal(exceptionMessage, ex)
            Return View()
        Catch ex As Exception
            log.Fatal("Erreur lors de la suppression d'un lieu d'incident :" & lieu.Libelle & Environment.NewLine & "Inner exception :" & ex.InnerException?.ToString, ex)
            Return View()
        End Try
    End Function
End Class
End Namespace
