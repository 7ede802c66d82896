Imports System.Data.Entity
Imports System.Web.Mvc
Imports log4net

Namespace Controllers
''' <summary>
''' Create, edit and delete actions for sensitive-data types, on the same pattern as the
''' personal-data controller. Writes go through the context field, success redirects to the GET
''' action, and failures are logged at Fatal level and answered with the plain view.
''' </summary>
Public Class DonneeCaractereSensibleController
    Inherits System.Web.Mvc.Controller
    Public Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ''' <summary>
    ''' Instance field, so each controller instance gets its own context and change tracking.
    ''' </summary>
    Private context As RegistreTraitementContext = New RegistreTraitementContext()

    ' GET: /DonneeCaractereSensible/Create
    Function Create() As ActionResult
        log.Info($"{Session("Usr").ToString()} :Navigation vers la page de création d'une donnée à caractère sensible.")
        Return View()
    End Function

    '
    ' POST: /DonneeCaractereSensible/Create
    <HttpPost()>
    Function Create(dcp As DonneeCaractereSensible) As ActionResult
        Dim estPresent As Boolean = False

        ' Runs before the Try, so an exception raised by this line is not handled by the Catch
        ' below.
        log.Info($"{Session("Usr").ToString()} :Création d'une donnée à caractère sensible :{dcp.Libelle}")

        Try
            If ModelState.IsValid Then

                If dcp IsNot Nothing Then
                    ' All existing labels are loaded and compared case-insensitively: with "Santé"
                    ' stored, a new "santé" is refused with the ViewBag message.
                    Dim verifExist As List(Of DonneeCaractereSensible) = context.DonneeCaractereSensible.ToList()

                    For Each donnee As DonneeCaractereSensible In verifExist
                        If donnee.Libelle.ToLower().Equals(dcp.Libelle.ToLower()) Then
                            estPresent = True
                            Exit For
                        End If
                    Next

                    'La donnée à caractère sensible n'est pas encore présente.
                    If Not estPresent Then

                        context.DonneeCaractereSensible.Add(dcp)

                        context.SaveChanges()
                        'Pour gérer l'alerte.

                        Session("Ajout") = True

                        ' Redirect after the save, with the Ajout session flag carrying the
                        ' success state to the next GET.
                        Return RedirectToAction("Create")
                    Else
                        log.Warn($"Cette donnée à caractère sensible est déjà présente :{dcp.Libelle}")
                        ' The duplicate path returns through View("Create") below, without the
                        ' entered model.
                        ViewBag.IsPresent = "Ce type de données sensibles est déjà défini."
                    End If
                End If
            Else
                ' Invalid input returns View(dcp) so the form is rendered again with the submitted
                ' values.
                log.Error("Le modèle n'est pas valide.")
                'Modèle non valide, réaffichage de la vue.
                Return View(dcp)
            End If

            Return View("Create")
        Catch ex As Exception
            ' Any failure in the duplicate check or the save ends here and renders the empty
            ' Create view.
            log.Fatal($"Erreur lors de la création d'une donnée à caractère sensible :{dcp.Libelle}{Environment.NewLine}Inner exception :{Environment.NewLine}{ex.InnerException?.ToString()}", ex)
            Return View()
        End Try
    End Function

    '
    '   GET: /DonneeCaractereSensible/Edit
    Function Edit() As ActionResult
        log.Info($"{Session("Usr").ToString()} :Navigation vers la page d'édition des données à caractère sensible.")
        'Tri pour avoir les données à caractères sensibles par ordre alphabétique du libellé
        Return View(context.DonneeCaractereSensible.OrderBy(Function(x) x.Libelle).ToList())
    End Function

    '
    ' POST: /DonneeCaractereSensible/Edit
    <HttpPost()>
    Function Edit(ByVal id As Long(), Libelle As String(), Tooltip As String()) As ActionResult

        Try
            log.Info($"{Session("Usr").ToString()} :Mise à jours des données à caractère sensible.")
            Dim donnee As DonneeCaractereSensible = Nothing
            ' i walks Libelle and Tooltip in step with id, so both arrays need at least as many
            ' entries as id. For example, id {2, 5} reads Libelle(0) and Libelle(1); a shorter
            ' array makes the index throw and the catch returns the plain view.
            Dim i As Integer = 0

            'Parcours des données à caractère sensible
            For Each idDonnee As Long In id
                ' Unknown ids give Nothing and skip both updates; for a found row, a Nothing or
                ' differing label or tooltip is replaced by the posted value.
                donnee = context.DonneeCaractereSensible.FirstOrDefault(Function(x) x.Id = idDonnee)

                'Renommage éventuel
                If donnee IsNot Nothing AndAlso (donnee.Libelle Is Nothing OrElse Not donnee.Libelle.Equals(Libelle(i))) Then
                    'Mise à jour du libellé
                    donnee.Libelle = Libelle(i)
                End If

                'Redéfinition éventuelle du tooltip
                If donnee IsNot Nothing AndAlso (donnee.Tooltip Is Nothing OrElse Not donnee.Tooltip.Equals(Tooltip(i))) Then
                    'Mise à jour du tooltip
                    donnee.Tooltip = Tooltip(i)
                End If

                ' One SaveChanges per row: a failure part-way leaves earlier rows written.
                context.SaveChanges()

                i = i + 1
            Next

            Return RedirectToAction("Edit")
        Catch ex As Exception
            log.Fatal($"Une erreur est survenue lors de la mise à jours des données à caractère sensible.{Environment.NewLine}Inner exception :{ex.InnerException?.ToString()}", ex)
            Return View()
        End Try
    End Function

    '
    ' GET: /DonneeCaractereSensible/Delete
    Function Delete() As ActionResult
        log.Info($"{Session("Usr").ToString()} :Navigation vers la page de suppression de données à caractère sensible.")
        'Cela va trier par ordre alphabétique du libellé grâce à OrderBy.
        Return View(context.DonneeCaractereSensible.OrderBy(Function(x) x.Libelle).ToList())
    End Function

    '
    ' POST: /DonneeCaractereSensible/Delete
    <HttpPost()>
    Function Delete(dcp As DonneeCaractereSensible) As ActionResult
        Try
            log.Info($"{Session("Usr").ToString()} :Suppression d'une donnée à caractère sensible :{dcp.Libelle}")

            ' Every processing record is loaded, and the type is removed from each one's
            ' DonneeCaractereSensible collection, with a save per removal, before the row is
            ' deleted.
            Dim traitements = context.Traitement.ToList()
            For Each trt In traitements
                If trt.DonneeCaractereSensible.Contains(dcp) Then
                    trt.DonneeCaractereSensible.Remove(dcp)
                    context.SaveChanges()
                End If
            Next

            ' The row is fetched again by Id because the posted object is not tracked by this
            ' context. If no row has that Id, Remove receives Nothing and throws, so the catch
            ' handles it and Supprime stays unset.
            context.DonneeCaractereSensible.Remove(context.DonneeCaractereSensible.FirstOrDefault(Function(x) x.Id = dcp.Id))
            context.SaveChanges()

            'Pour gérer l'alerte.
            Session("Supprime") = True

            Return RedirectToAction("Delete", "DonneeCaractereSensible")
        Catch ex As Exception
            log.Fatal($"Erreur lors de la suppression d'une donnée à caractère sensible :{dcp.Libelle}{Environment.NewLine}Inner exception :{ex.InnerException?.ToString()}", ex)
            Return View()
        End Try
    End Function

End Class
End Namespace
