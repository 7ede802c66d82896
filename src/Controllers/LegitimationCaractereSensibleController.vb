Imports System.Web.Mvc
Imports System.Linq

Namespace Controllers
Public Class LegitimationCaractereSensibleController
    Inherits Controller

    ''' <summary>
    ''' Each controller instance gets its own context, so the entities loaded during a request are
    ''' the ones that SaveChanges writes back.
    ''' </summary>
    Private context As RegistreTraitementContext = New RegistreTraitementContext()
    ''' <summary>
    ''' This is a shared logger named after this class. Every action here calls ToString on
    ''' Session("Usr"), which the login action sets, so the actions expect a signed-in session.
    ''' </summary>
    Public Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Function Create() As ActionResult
        log.Info(Session("Usr").ToString & " :Navigation vers la page de création d'une base de légitimation pour les données à caractère sensible.")
        Return View()
    End Function

    'POST: LegitimationCaractereSensible/Create
    <HttpPost>
    Function Create(ByVal base As LegitimationCaractereSensible) As ActionResult

        log.Info(Session("Usr").ToString & " :Création d'une base de légitimation pour les données à caractère sensible :" & base.Libelle)

        Try
            ' An invalid model returns the same view with the posted values, so the form is
            ' redisplayed with its validation messages.
            If ModelState.IsValid Then
                If base IsNot Nothing Then

                    Dim isPresent As Boolean = False
                    Dim results As List(Of LegitimationCaractereSensible)
                    ' Every row is loaded and compared in memory, ignoring case. Posting
                    ' "Consentement" when "consentement" exists sets isPresent, and nothing is
                    ' saved.
                    results = context.LegitimationCaractereSensible.ToList
                    For Each x In results
                        If x.Libelle.ToLower.Equals(base.Libelle.ToLower) Then
                            isPresent = True
                            Exit For
                        End If
                    Next

                    If isPresent = False Then
                        context.LegitimationCaractereSensible.Add(base)
                        context.SaveChanges()
                        ' The Ajout session flag is set for the page reached by the redirect.
                        ' Redirecting instead of returning the view keeps a refresh from posting
                        ' the form again.
                        Session.Item("Ajout") = True
                        Return RedirectToAction("Create")
                    Else
                        log.Warn("Cette base de légitimation pour les données à caractère sensible est déjà définie.")
                        ' The duplicate case falls through to View() below without the posted
                        ' model, so the form comes back empty with this message.
                        ViewBag.IsPresent = "Cette base de légitimation est déjà définie."
                    End If
                End If
            Else
                log.Error("Le modèle n'est pas correct.")
                Return View(base)
            End If
            Return View()
        Catch ex As Exception
            ' Any failure, including a database error raised by SaveChanges, is logged and the
            ' empty form is shown again.
            log.Fatal("Erreur lors de la création d'une nouvelle base de légitimation pour les données à caractère sensible.", ex)
            Return View()
        End Try

    End Function

    Function Edit() As ActionResult

        log.Info(Session("Usr").ToString & " :Navigation vers la page d'édition des bases de légitimation pour les données à caractère sensible.")
        ' All rows are listed in Libelle order. The Edit POST expects the form to send id, Libelle
        ' and Tooltip back as arrays in that same order.
        Return View(context.LegitimationCaractereSensible.OrderBy(Function(x) x.Libelle).ToList)
    End Function

    'POST : LegitimationCaractereSensible/Edit
    <HttpPost>
    Function Edit(ByVal id() As Long, ByVal Libelle() As String, ByVal Tooltip() As String) As ActionResult

        Try
            log.Info(Session("Usr").ToString & " :Mise à jours des bases de légitimation pour les données à caractère sensible.")
            Dim temp As LegitimationCaractereSensible = Nothing
            Dim i As Integer = 0

            ' id, Libelle and Tooltip are parallel arrays matched by position i, so the third id
            ' gets the third label and tooltip. Shorter Libelle or Tooltip arrays make indexing
            ' throw, and the catch shows the view.
            For Each x In id

                temp = context.LegitimationCaractereSensible.FirstOrDefault(Function(p) p.Id = x)
                ' A value is assigned only when it differs or the stored one is null, so unchanged
                ' rows cause no update. An id that is not found is skipped but still advances i.
                If temp IsNot Nothing AndAlso (temp.Libelle Is Nothing OrElse temp.Libelle.Equals(Libelle(i)) = False) Then
                    temp.Libelle = Libelle(i)
                End If
                If temp IsNot Nothing AndAlso (temp.Tooltip Is Nothing OrElse temp.Tooltip.Equals(Tooltip(i)) = False) Then
                    temp.Tooltip = Tooltip(i)
                End If
                ' Saving inside the loop commits each row on its own, so a failure partway leaves
                ' the earlier rows already updated.
                context.SaveChanges()
                i += 1
            Next
            Return RedirectToAction("Edit")

        Catch ex As Exception
            log.Fatal("Erreur lors de la mise à jours des bases de légitimation pour les données à caractère sensible." & Environment.NewLine & "Inner exception :" & Environment.NewLine & ex.InnerException?.ToString, ex)
            Return View()
        End Try
    End Function

    Function Delete() As ActionResult
        log.Info(Session("Usr").ToString & " :Navigation vers la page de suppression d'une base de légitimation pour les données à caractère sensible.")
        Return View(context.LegitimationCaractereSensible.OrderBy(Function(x) x.Libelle).ToList)
    End Function

    'POST : LegitimationCaractereSensible/Delete
    <HttpPost>
    Function Delete(ByVal base As LegitimationCaractereSensible) As ActionResult
        Try
            log.Info(Session("Usr").ToString & " :Suppression d'une base de légitimation pour les données à caractère sensible :" & base.Libelle)
            ' Before the row is removed, every Traitement pointing at it is moved to another base.
            ' That base is the first in Libelle order, or the second if the deleted one is first.
            Dim traitements As List(Of Traitement) = context.Traitement.ToList
            For Each trt In traitements
                If trt.IdLegitimationSensible = base.Id Then
                    ' When this is the only row, the treatments keep the deleted Id, because there
                    ' is no other base to move them to.
                    If context.LegitimationCaractereSensible.Count > 1 Then
                        ' With rows sorted A (Id 3), B (Id 7), C (Id 9), deleting Id 3 moves
                        ' treatments to 7, and deleting Id 9 moves them to 3.
                        If context.LegitimationCaractereSensible.OrderBy(Function(x) x.Libelle).ToList(0).Id = base.Id Then
                            trt.IdLegitimationSensible = context.LegitimationCaractereSensible.OrderBy(Function(x) x.Libelle).ToList(1).Id
                        Else
                            trt.IdLegitimationSensible = context.LegitimationCaractereSensible.OrderBy(Function(x) x.Libelle).ToList(0).Id

                        End If
                    End If
                    context.SaveChanges()
                End If
            Next

            ' The row is looked up again by Id in this context because the posted base is built
            ' from the form and is not tracked, while Remove needs the tracked instance.
            context.LegitimationCaractereSensible.Remove(context.LegitimationCaractereSensible.FirstOrDefault(Function(x) x.Id = base.Id))
            context.SaveChanges()
            ' The Supprime flag plays the same role as Ajout in Create, for the page reached by
            ' the redirect.
            Session.Item("Supprime") = True
            Return RedirectToAction("Delete", "LegitimationCaractereSensible")
        Catch ex As Exception
            log.Fatal("Erreur lors de la suppression d'une base de légitimation des données à caractère sensible :" & base.Libelle & Environment.NewLine & "Inner exception :" & Environment.NewLine & ex.InnerException?.ToString, ex)
            Return View()
        End Try

    End Function
End Class
End Namespace
