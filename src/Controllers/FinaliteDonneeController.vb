Imports System.Diagnostics.CodeAnalysis
Imports System.Web.Mvc
Imports log4net

Namespace Controllers
Public Class FinaliteDonneeController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' A single context is created per controller instance and every action reads and writes
    ''' through it, so each SaveChanges call commits whatever tracked entities were changed earlier
    ''' in the same request.
    ''' </summary>
    Private context As New RegistreTraitementContext
    Public Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Function Create() As ActionResult
        ' Each log line is prefixed with Session("Usr"), which is expected to hold the current
        ' user's identifier before any action runs.
        log.Info(Session("Usr").ToString & " : Navigation vers la page de création d'une finalité de donnée.")
        Return View()
    End Function

    <HttpPost>
    Function Create(finalite As FinaliteDonnee) As ActionResult
        Dim present = False
        log.Info(Session("Usr").ToString & " :Création d'une nouvelle finalité de donnée :" & finalite.Libelle)
        Try
            If ModelState.IsValid Then
                If finalite IsNot Nothing Then
                    'Vérifie que cette finalité n'est pas déjà définie
                    Dim finaliteList = context.FinaliteDonnee.ToList()
                    For Each fin In finaliteList
                        ' The duplicate check is case-insensitive because both labels go through
                        ' ToLower: an existing "Paie" and a submitted "PAIE" both become "paie",
                        ' so present is set and nothing is saved.
                        If fin.Libelle.ToLower.Equals(finalite.Libelle.ToLower) Then
                            present = True
                            Exit For
                        End If
                    Next

                    If Not present Then
                        'Sauvegarde la modification
                        context.FinaliteDonnee.Add(finalite)
                        context.SaveChanges()
                        ' The Session("Ajout") flag lets the view shown after the redirect report
                        ' the addition, and redirecting keeps a browser refresh from posting the
                        ' form again.
                        Session("Ajout") = True
                        Return RedirectToAction("Create")
                    Else
                        log.Warn("Cette finalité de donnée existe déjà :" & finalite.Libelle)
                        ' After this message is set, control falls through to View() below, which
                        ' renders the form with no model and only this message to explain the
                        ' refusal.
                        ViewBag.IsPresent = "Cette finalité est déjà définie."
                    End If
                End If
            Else
                log.Error("Le modèle n'est pas valide.")
                ' An invalid model redisplays the posted values so the user can correct them.
                Return View(finalite)
            End If
            Return View()
        Catch ex As Exception
            log.Fatal("Une erreur est survenue lors de la création d'une nouvelle finalité de donée :" & finalite.Libelle & Environment.NewLine & "Inner exception :" & Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), ""), ex)
            Return View()
        End Try
    End Function

    Function Edit() As ActionResult
        log.Info(Session("Usr").ToString & " :Navigation vers la page d'édition des finalités de données")
        ' The finalités are sorted by Libelle, and the Edit post expects the form built from this
        ' list to send back its fields in the same row order.
        Return View(context.FinaliteDonnee.OrderBy(Function(x) x.Libelle).ToList)
    End Function

    ''' <summary>
    ''' The three arrays are parallel: Libelle(i) and Tooltip(i) belong to the finalité whose key is
    ''' id(i), so the form must post them with equal lengths and in matching order.
    ''' </summary>
    <HttpPost>
    Function Edit(id() As Long, Libelle() As String, Tooltip() As String) As ActionResult
        Try
            log.Info(Session("Usr").ToString & " :Edition des finalités de données.")
            Dim finalite As FinaliteDonnee = Nothing
            Dim i = 0

            For Each fin In id
                finalite = context.FinaliteDonnee.FirstOrDefault(Function(x) x.Id = fin)
                ' A value is assigned only when it is Nothing or differs from the posted one, so
                ' unchanged rows produce no update when the changes are saved.
                If finalite IsNot Nothing AndAlso (finalite.Libelle Is Nothing OrElse Not finalite.Libelle.Equals(Libelle(i))) Then
                    finalite.Libelle = Libelle(i)
                End If

                If finalite IsNot Nothing AndAlso (finalite.Tooltip Is Nothing OrElse Not finalite.Tooltip.Equals(Tooltip(i))) Then
                    finalite.Tooltip = Tooltip(i)
                End If
                'Sauvegarde la modification
                context.SaveChanges()
                ' The index advances for every id, including ids with no matching row, so the
                ' three arrays stay aligned.
                i += 1
            Next

            Return RedirectToAction("Edit")
        Catch ex As Exception
            log.Fatal("Erreur lors de la mise à jours des finalités de données." & Environment.NewLine & "Inner exception :" & Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), ""), ex)
            Return View()
        End Try

    End Function

    Function Delete() As ActionResult
        log.Info(Session("Usr").ToString & " :Navigation vers la page de suppression d'une finalité de donnée.")
        Return View(context.FinaliteDonnee.OrderBy(Function(x) x.Libelle).ToList)
    End Function

    <HttpPost>
    Function Delete(finalite As FinaliteDonnee) As ActionResult
        Try
            ' Every Traitement that points to this finalité is moved to another one before
            ' removal, so the delete is not blocked by the reference.
            log.Info(Session("Usr").ToString & " :Suppression d'une finalité de donnée :" & finalite.Libelle)

            Dim TraitList = context.Traitement.ToList
            For Each trait In TraitList
                If trait.IdFinaliteDonnee = finalite.Id Then

                    ' Vérifie qu'il n'y a pas de problème de clef étrangère avec traitement
                    If context.FinaliteDonnee.Count > 1 Then
                        ' Remplace cette finalité de donnée du traitement par une autre.
                        If context.FinaliteDonnee.OrderBy(Function(x) x.Libelle).ToList()(0).Id = finalite.Id Then
                            trait.IdFinaliteDonnee = context.FinaliteDonnee.OrderBy(Function(x) x.Libelle).ToList()(1).Id
                        Else
                            trait.IdFinaliteDonnee = context.FinaliteDonnee.OrderBy(Function(x) x.Libelle).ToList()(0).Id
                        End If
                    End If
                    context.SaveChanges()
                End If
            Next
            ' The entity to remove is looked up by Id in the context instead of using the posted
            ' object.
            context.FinaliteDonnee.Remove(context.FinaliteDonnee.FirstOrDefault(Function(x) x.Id = finalite.Id))
            context.SaveChanges()

            Session("Supprime") = True
            Return RedirectToAction("Delete", "FinaliteDonnee")

        Catch ex As Exception
            log.Fatal("Erreur lors de la suppression d'une finalité de donnée :" & finalite.Libelle & Environment.NewLine & "Inner exception :" & Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), ""), ex)
            Return View()
        End Try
    End Function

End Class
End Namespace
