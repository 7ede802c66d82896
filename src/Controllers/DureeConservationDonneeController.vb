Imports System.Web.Mvc
Imports log4net
Namespace Controllers
''' <summary>
''' Manages the list of data retention durations through create, edit and delete pages, each with a
''' GET action that renders a view and a POST action that writes through the shared context field.
''' Create rejects a label that matches an existing one, ignoring case, and sets a session flag
''' before redirecting back to the form. Edit receives parallel arrays posted from the list page and
''' applies them by position. Delete first moves every treatment that points at the removed duration
''' onto another duration, then deletes the row. Every action logs with the user name read from the
''' session key "Usr".
''' </summary>
Public Class DureeConservationDonneeController
    Inherits System.Web.Mvc.Controller
    ''' <summary>
    ''' One context per controller instance, so all of its actions query and save through the same
    ''' tracked set of entities.
    ''' </summary>
    Private ctx As New RegistreTraitementContext
    Public Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ' GET: /DureeConservationDonnee/Create
    Function Create() As ActionResult
        ' Requires "Usr" to be present in the session, because ToString is called on its value
        ' before the view is returned.
        log.Info(Session("Usr").ToString + " :Navigation vers la page de création d'une durée de conservation des données.")
        Return View()
    End Function

    ' POST: /DureeConservationDonnee/Create
    <HttpPost>
    Function Create(duree As DureeConservationDonnee) As ActionResult
        'Création d'une durée de conservation des données.
        Dim isPresent As Boolean = False
        log.Info(Session("Usr").ToString + " :Création d'une nouvelle durée de conservation des données :" + duree.Libelle)
        Try
            If ModelState.IsValid Then
                If Not duree Is Nothing Then
                    ' Loads every row and compares lower-cased labels, so posting "Court" when
                    ' "court" already exists counts as a duplicate and nothing is added.
                    Dim durees = ctx.DureeConservationDonnee.ToList
                    For Each item In durees
                        If item.Libelle.ToLower.Equals(duree.Libelle.ToLower) Then
                            isPresent = True
                            Exit For
                        End If
                    Next
                    If Not isPresent Then
                        ctx.DureeConservationDonnee.Add(duree)
                        ctx.SaveChanges()
                        ' Sets the flag and then redirects to the GET form, so reloading the page
                        ' afterwards does not post the same duration again.
                        Session("Ajout") = True
                        Return RedirectToAction("Create")
                    Else
                        log.Warn("Cette durée de conservation des données est déjà définie :" + duree.Libelle)
                        ' Execution then reaches the View("Create") return below, which renders
                        ' the form without the posted model.
                        ViewBag.IsPresent = "Cette durée de conservation des données est déjà définie."
                    End If
                End If
            Else
                log.Error("Le modèle n'est pas valide.")
                ' Returns the posted object so the entered values and the validation messages stay
                ' on the form.
                Return View(duree)
            End If
            Return View("Create")
        Catch ex As Exception
            log.Fatal("Une erreur est survenue lors de la création d'une nouvelle durée de conservation des données :" + duree.Libelle + Environment.NewLine + "Inner exception :" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
            Return View()
        End Try

    End Function

    ' GET: /DureeConservationDonnee/Edit
    Function Edit() As ActionResult
        log.Info(Session("Usr").ToString + " :Navigation vers la page d'édition des durées de conservation des données.")
        Return View(ctx.DureeConservationDonnee.OrderBy(Function(x) x.Libelle).ToList)
    End Function

    ' POST: /DureeConservationDonnee/Edit
    <HttpPost>
    Function Edit(id As Long(), Libelle As String(), Tooltip As String()) As ActionResult
        'Edite une durée de conservation des données.
        Try
            log.Info(Session("Usr").ToString + " :Edition des durées de conservation des données.")
            Dim durée As DureeConservationDonnee = Nothing
            Dim i As Integer = 0
            ' The three arrays are matched by position: with id = {4, 9} and Libelle = {"1 an", "5
            ' ans"}, row 4 gets "1 an". The counter i advances even when no row has that id, which
            ' keeps later positions aligned.
            For Each item In id
                durée = ctx.DureeConservationDonnee.FirstOrDefault(Function(x) x.Id = item)
                ' Assigns only when the stored value is Nothing or differs. Equals is
                ' case-sensitive here, unlike the duplicate check in Create.
                If durée IsNot Nothing AndAlso (durée.Libelle Is Nothing OrElse Not durée.Libelle.Equals(Libelle(i))) Then
                    durée.Libelle = Libelle(i)
                End If
                If durée IsNot Nothing AndAlso (durée.Tooltip Is Nothing OrElse Not durée.Tooltip.Equals(Tooltip(i))) Then
                    durée.Tooltip = Tooltip(i)
                End If
                ' Saves after each id, so rows updated before an exception stay saved.
                ctx.SaveChanges()
                i = i + 1
            Next
            Return RedirectToAction("Edit")
        Catch ex As Exception
            log.Fatal("Une erreur est survenue lors de la mise à jours des durées de conservation des données." + Environment.NewLine + "Inner exception :" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
            Return View()
        End Try

    End Function

    ' GET: /DureeConservationDonnee/Delete
    Function Delete() As ActionResult
        log.Info(Session("Usr").ToString + " :Navigation vers la page de suppression des durées de conservation de données.")
        Return View(ctx.DureeConservationDonnee.OrderBy(Function(x) x.Libelle).ToList)
    End Function

    ' POST: /DureeConservationDonnee/Delete
    <HttpPost>
    Function Delete(duree As DureeConservationDonnee) As ActionResult
        'Supprime une durée de conservation des données.
        Try
            log.Info(Session("Usr").ToString + " :Suppression d'une durée de conservation des données :" + duree.Libelle)
            Dim traitements = ctx.Traitement.ToList
            For Each item In traitements
                ' Each treatment that uses the duration is moved to the first duration in label
                ' order, or to the second one if the first is the duration being deleted. For
                ' example, with "1 an" (Id 3) and "5 ans" (Id 7), deleting Id 3 moves those
                ' treatments to Id 7, and deleting Id 7 moves them to Id 3.
                If item.IdDureeConservationDonnee = duree.Id Then
                    ' When this is the only duration, the treatment keeps its current reference.
                    If ctx.DureeConservationDonnee.Count > 1 Then
                        If ctx.DureeConservationDonnee.OrderBy(Function(x) x.Libelle).ToList(0).Id = duree.Id Then
                            item.IdDureeConservationDonnee = ctx.DureeConservationDonnee.OrderBy(Function(x) x.Libelle).ToList(1).Id
                        Else
                            item.IdDureeConservationDonnee = ctx.DureeConservationDonnee.OrderBy(Function(x) x.Libelle).ToList(0).Id
                        End If
                    End If
                    ctx.SaveChanges()
                End If
            Next
            ' Removes the entity looked up by Id rather than the posted object, which the context
            ' is not tracking.
            ctx.DureeConservationDonnee.Remove(ctx.DureeConservationDonnee.FirstOrDefault(Function(x) x.Id = duree.Id))
            ctx.SaveChanges()
            Session("Supprime") = True
            Return RedirectToAction("Delete", "DureeConservationDonnee")
        Catch ex As Exception
            log.Fatal("Une erreur est survenue lors de la suppression d'une durée de conservation de données :" + duree.Libelle + Environment.NewLine + "Inner exception :" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
            Return View()
        End Try
    End Function
End Class
End Namespace
