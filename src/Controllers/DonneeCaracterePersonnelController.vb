Imports System.Data.Entity
Imports System.Web.Mvc
Imports log4net

Namespace Controllers
''' <summary>
''' Each POST action saves through the context field and then redirects to its GET action, so
''' refreshing the page repeats the GET rather than the write. Failures are logged at Fatal level
''' and answered with the plain view.
''' </summary>
Public Class DonneeCaracterePersonnelController
    Inherits System.Web.Mvc.Controller
    ''' <summary>
    ''' Logger named after this class, found by reflection on the method that initialises the field,
    ''' and shared by every instance.
    ''' </summary>
    Public Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
    ''' <summary>
    ''' One context per controller instance; entities loaded in an action stay tracked by it until
    ''' SaveChanges writes them.
    ''' </summary>
    Private context As RegistreTraitementContext = New RegistreTraitementContext()

    '
    ' GET: /DonneeCaracterePersonnel/Create
    Function Create() As ActionResult
        ' Every action builds its log line from Session("Usr"), so that session entry has to be
        ' set before any of them is called.
        log.Info($"{Session("Usr").ToString()} :Navigation vers la page de création des données à caractère personnel. ")

        Return View()
    End Function

    '
    ' POST: /DonneeCaracterePersonnel/Create
    <HttpPost()>
    Function Create(dcp As DonneeCaracterePersonnel) As ActionResult
        Dim estPresent As Boolean = False

        log.Info($"{Session("Usr").ToString()} :Ajout d'un nouveau type de données à caractère personnel.")

        Try
            If ModelState.IsValid Then

                If dcp IsNot Nothing Then

                    ' Duplicate check in memory over all rows, comparing lower-cased labels: with
                    ' "Adresse" stored, a new "ADRESSE" sets estPresent and is not added.
                    Dim verifExist As List(Of DonneeCaracterePersonnel) = context.DonneeCaracterePersonnel.ToList()
                    For Each donnee As DonneeCaracterePersonnel In verifExist
                        If donnee.Libelle.ToLower().Equals(dcp.Libelle.ToLower()) Then
                            estPresent = True
                            Exit For
                        End If
                    Next

                    If Not estPresent Then

                        context.DonneeCaracterePersonnel.Add(dcp)

                        context.SaveChanges()

                        ' Kept in session rather than ViewBag because ViewBag does not survive the
                        ' redirect that follows.
                        Session("Ajout") = True

                        Return RedirectToAction("Create")
                    Else
                        log.Error($"Cette donnée à caractère personnel est déjà présente :{dcp.Libelle}")
                        ' No return here: the duplicate case falls through to View("Create"),
                        ' which renders the form with this message but without the entered values.
                        ViewBag.IsPresent = "Ce type de données personnelles est déjà défini."
                    End If

                End If
            Else
                'Modèle non valide, réaffichage de la vue.
                log.Error("Le modèle n'est pas valide.")
                Return View(dcp)
            End If

            ' Also reached when the bound model is Nothing.
            Return View("Create")
        Catch ex As Exception
            ' The null-conditional keeps the log call from failing when the exception has no inner
            ' exception.
            log.Fatal($"Une erreur est survenue lors de la création d'une nouvelle donnée à caractère personnel :{dcp.Libelle}{Environment.NewLine}Inner exception :{Environment.NewLine}{ex.InnerException?.ToString()}", ex)
            Return View()
        End Try
    End Function


    '
    '   GET: /DonneeCaracterePersonnel/Edit
    Function Edit() As ActionResult
        log.Info($"{Session("Usr").ToString()} :Navigation vers l'édition de données à caractère personnel.")

        'Tri pour avoir les données à caractère personnel par ordre alphabétique du libellé.
        Return View(context.DonneeCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList())
    End Function

    '
    ' POST: /DonneeCaracterePersonnel/Edit
    <HttpPost()>
    Function Edit(ByVal id As Long(), Libelle As String(), Tooltip As String()) As ActionResult

        Try
            log.Info($"{Session("Usr").ToString()} :Edition des données à caractère personnel.")
            Dim donnee As DonneeCaracterePersonnel = Nothing
            ' Index into Libelle and Tooltip: the three posted arrays are parallel, so id(i),
            ' Libelle(i) and Tooltip(i) describe the same row. For example, id {4, 9} with Libelle
            ' {"Nom", "Email"} renames row 9 to "Email".
            Dim i As Integer = 0

            'Parcours des données à caractère personnel
            For Each idDonnee As Long In id
                ' One query per posted id; an id with no row leaves donnee Nothing, both updates
                ' are skipped, and i still advances so later rows stay aligned.
                donnee = context.DonneeCaracterePersonnel.FirstOrDefault(Function(x) x.Id = idDonnee)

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

                ' Saved after each row, so rows handled before an exception stay written while the
                ' rest are not.
                context.SaveChanges()

                i = i + 1
            Next

            ' The redirect reloads the sorted list from the database.
            Return RedirectToAction("Edit")
        Catch ex As Exception
            log.Fatal($"Une erreur est survenue lors de l'édition des informations des données à caractères personnel.{Environment.NewLine}Inner exception :{Environment.NewLine}{ex.InnerException?.ToString()}", ex)
            Return View()
        End Try
    End Function

    '
    ' GET: /DonneeCaracterePersonnel/Delete
    Function Delete() As ActionResult
        log.Info($"{Session("Usr").ToString()} :Navigation vers la page de suppression d'une donnée à caractère personnel.")

        'Cela va trier par ordre alphabétique du libellé grâce à OrderBy.
        Return View(context.DonneeCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList())
    End Function

    '
    ' POST: /DonneeCaracterePersonnel/Delete
    <HttpPost()>
    Function Delete(dcp As DonneeCaracterePersonnel) As ActionResult

        Try
            log.Info($"{Session("Usr").ToString()} :Suppression d'une donnée à caractère personnel :{dcp.Libelle}")

            ' Unlinks the type from every processing record holding it in its
            ' DonneeCaracterePersonnel collection before the row itself is removed, saving after
            ' each unlink.
            Dim traitements = context.Traitement.ToList()
            For Each trt In traitements
                If trt.DonneeCaracterePersonnel.Contains(dcp) Then
                    trt.DonneeCaracterePersonnel.Remove(dcp)
                    context.SaveChanges()
                End If
            Next

            ' The posted object comes from model binding, not from this context, so the row to
            ' remove is looked up again by Id.
            Dim donnee As DonneeCaracterePersonnel = context.DonneeCaracterePersonnel.FirstOrDefault(Function(x) x.Id = dcp.Id)

            ' An Id with no row skips the removal but still sets the Supprime flag and redirects.
            If donnee IsNot Nothing Then
                context.DonneeCaracterePersonnel.Remove(donnee)
                context.SaveChanges()
            End If

            'Pour gérer l'alerte.
            Session("Supprime") = True

            Return RedirectToAction("Delete", "DonneeCaracterePersonnel")
        Catch ex As Exception
            log.Fatal($"Une erreur est survenue lors de la suppression d'une donnée à caractère personnel :{dcp.Libelle}{Environment.NewLine}Inner exception :{Environment.NewLine}{ex.InnerException?.ToString()}", ex)
            Return View()
        End Try
    End Function

End Class
End Namespace
