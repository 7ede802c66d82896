Imports System.Data.Entity
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Web.Mvc

Namespace Controllers
    Public Class PersonneConcerneeController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' Each controller instance owns this one context; every action reads through it and
        ''' persists its changes with its own SaveChanges calls.
        ''' </summary>
        Dim context As New RegistreTraitementContext

        Public Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

        Function Create() As ActionResult
            log.Info(Session("Usr") & " :Navigation vers la page de création d'un nouveau type de personne concernée par la conservation des données.")
            Return View()
        End Function

        <HttpPost>
        Public Function Create(pers As PersonneConcernee) As ActionResult
            log.Info(Session("Usr").ToString & " :Création d'un nouveau type de personne concernée par la conservation des données :" & pers.Libelle)
            Dim estPresent As Boolean = False

            Try
                If ModelState.IsValid Then
                    If pers IsNot Nothing Then
                        ' All rows are loaded and compared in memory after ToLower, so "Client"
                        ' and "client" count as the same label; the loop stops at the first match.
                        Dim col = context.PersonneConcernee.ToList
                        For Each p As PersonneConcernee In col
                            If p.Libelle.ToLower.Equals(pers.Libelle.ToLower) Then
                                estPresent = True
                                Exit For
                            End If
                        Next
                        ' Only a label not found above is saved; Session("Ajout") carries the
                        ' success flag to the GET Create page reached through the redirect.
                        If Not estPresent Then
                            context.PersonneConcernee.Add(pers)
                            context.SaveChanges()
                            Session("Ajout") = True
                            Return RedirectToAction("Create")
                        Else
                            log.Warn("Ce type de personne concernée est déjà définie.")
                            ' For a duplicate, the message goes to ViewBag and control falls
                            ' through to the plain View() below, so the form comes back without
                            ' the posted values.
                            ViewBag.IsPresent = "Ce type de personne concernée est déjà défini."
                        End If
                    End If
                Else
                    log.Error("Le modèle n'est pas correct.")
                    ' An invalid model re-renders the form with the posted object so the entered
                    ' values stay visible.
                    Return View(pers)
                End If

                Return View()
            Catch ex As Exception
                log.Fatal("Erreur lors de la création d'un nouveau type de personne concernée par la conservation des données :" & pers.Libelle & System.Environment.NewLine & "Inner exception :" & System.Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), ex)
                Return View()
            End Try
        End Function


        Function Edit() As ActionResult
            log.Info(Session("Usr").ToString & " :Navigation vers la page d'édition des types de personne concernée par la conservation des données.")
            ' The list is ordered by Libelle; the POST Edit receives its fields back in the order
            ' the view renders them.
            Return View(context.PersonneConcernee.OrderBy(Function(x) x.Libelle).ToList)
        End Function

        <HttpPost>
        Public Function Edit(id() As Long, Libelle() As String, Tooltip() As String) As ActionResult
            Try
                log.Info(Session("Usr").ToString & " :Edition des types de personnes concernées par la conservation des données.")
                Dim d As PersonneConcernee = Nothing

                Dim i As Integer = 0
                For Each _id In id
                    ' Each id is looked up separately; an id with no row leaves d as Nothing, both
                    ' updates are skipped, and i still advances so the next id keeps its matching
                    ' index.
                    d = context.PersonneConcernee.FirstOrDefault(Function(x) x.Id = _id)
                    ' A field is assigned only when its stored value differs from the posted one;
                    ' a stored Nothing always takes the posted value.
                    If d IsNot Nothing AndAlso (d.Libelle Is Nothing OrElse Not d.Libelle.Equals(Libelle(i))) Then
                        d.Libelle = Libelle(i)
                    End If
                    If d IsNot Nothing AndAlso (d.Tooltip Is Nothing OrElse Not d.Tooltip.Equals(Tooltip(i))) Then
                        d.Tooltip = Tooltip(i)
                    End If
                    ' SaveChanges runs once per id, so rows saved before an exception stay saved
                    ' when the catch block returns the view.
                    context.SaveChanges()
                    i += 1
                Next

                Return RedirectToAction("Edit")
            Catch ex As Exception
                log.Fatal("Erreur lors de la mise à jours des types de personne concernées par la conservation des données." & System.Environment.NewLine & "Inner exception :" & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), ex)
                Return View()
            End Try
        End Function

        Function Delete() As ActionResult
            log.Info(Session("Usr").ToString & " :Navigation vers la page de suppression des type de personnes concernée par la conservation des données.")
            ' The view lists types in Libelle order, the same order the POST Delete uses to choose
            ' the replacement type.
            Return View(context.PersonneConcernee.OrderBy(Function(x) x.Libelle).ToList)
        End Function

        <HttpPost>
        Public Function Delete(pers As PersonneConcernee) As ActionResult
            Try
                log.Info(Session("Usr").ToString & " :Suppression d'un type de personne concernée par la conservation des données :" & pers.Libelle)
                ' Before the type is removed, every Traitement pointing at it is moved to another
                ' type: the first one by Libelle order, or the second if the deleted one is first.
                ' With Adulte(5), Enfant(2) and Patient(9), deleting Adulte moves its traitements
                ' to Enfant (2), while deleting Patient moves them to Adulte (5).
                Dim col = context.Traitement.ToList
                For Each t As Traitement In col
                    If t.IdPersonneConcerne = pers.Id Then
                        ' When the deleted type is the only one left, its traitements keep their
                        ' link and SaveChanges still runs.
                        If context.PersonneConcernee.Count > 1 Then
                            If context.PersonneConcernee.OrderBy(Function(x) x.Libelle).ToList(0).Id = pers.Id Then
                                t.IdPersonneConcerne = context.PersonneConcernee.OrderBy(Function(x) x.Libelle).ToList(1).Id
                            Else
                                t.IdPersonneConcerne = context.PersonneConcernee.OrderBy(Function(x) x.Libelle).ToList(0).Id
                            End If
                        End If
                        context.SaveChanges()
                    End If
                Next

                ' The entity found by Id in the context is removed, not the posted object, which
                ' the context is not tracking.
                context.PersonneConcernee.Remove(context.PersonneConcernee.FirstOrDefault(Function(x) x.Id = pers.Id))

                context.SaveChanges()

                ' Session("Supprime") carries the success flag to the GET Delete page reached
                ' through the redirect.
                Session("Supprime") = True
                Return RedirectToAction("Delete", "PersonneConcernee")
            Catch ex As Exception
                log.Fatal("Erreur lors de la suppression d'un type de personne concernée par la conservation des données :" & pers.Libelle & System.Environment.NewLine & "Inner exception :" & System.Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), ex)
                Return View()
            End Try
        End Function

    End Class
End Namespace
