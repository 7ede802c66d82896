Imports System.Linq
Imports System.Web
Imports System.Web.Mvc
Imports System.Data.Entity

Namespace Controllers

    ''' <summary>
    ''' Controller for the SourceMenace reference list. Create adds an entry unless one with the
    ''' same Libelle already exists. Edit rewrites Libelle and Tooltip for many rows at once from
    ''' arrays posted by the form. Delete first unlinks the entry from every Traitement and then
    ''' removes it.
    ''' </summary>
    Public Class SourceMenaceController
        Inherits System.Web.Mvc.Controller
        ''' <summary>
        ''' One RegistreTraitementContext per controller instance; every action reads and saves
        ''' through it, so entities loaded in an action stay tracked by it until the request ends.
        ''' </summary>
        Private context As RegistreTraitementContext = New RegistreTraitementContext()

        ''' <summary>
        ''' Logger named after the declaring type and shared by all instances of this controller.
        ''' </summary>
        Public Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
        '
        ' GET: /SourceMenace/Create
        Function Create() As ActionResult
            ' Session("Usr") is read with ToString, so this action expects the user name to be
            ' stored in session already.
            log.Info(Session("Usr").ToString + " :Navigation vers la page de création des sources de menaces pour un traitement.")
            Return View()
        End Function

        '
        ' POST: /SourceMenace/Create
        <HttpPost()> _
        Function Create(ByVal src As SourceMenace, ByVal collection As FormCollection) As ActionResult
            Try
                log.Info(Session("Usr").ToString + " :Création d'une nouvelle source de menace :" + src.Libelle)
                Dim isPresent As Boolean = False

                ' When validation fails, the posted object is sent back to the view so the user
                ' keeps what was typed.
                If Not ModelState.IsValid Then
                    log.Error("Le modèle n'est pas correct.")
                    Return View(src)
                End If

                If src IsNot Nothing Then
                    ' Duplicate check loads every row and compares Libelle in memory with
                    ' String.Equals, which is ordinal and case-sensitive: "Interne" and "interne"
                    ' count as different, so both can be stored.
                    Dim lst As List(Of SourceMenace) = context.SourceMenace.ToList()
                    For Each p In lst
                        If p.Libelle.Equals(src.Libelle) Then
                            isPresent = True
                            Exit For
                        End If
                    Next

                    If Not isPresent Then
                        context.SourceMenace.Add(src)
                        context.SaveChanges()

                        ' Session flag that outlives the redirect, set only after a successful
                        ' save.
                        Session("Ajout") = True

                        ' Redirecting after the post means a browser refresh does not submit the
                        ' same entry again.
                        Return RedirectToAction("Create")
                    Else
                        log.Warn("Ce type de source de menace est déjà définie.")
                        ' Message for the view when the Libelle is already taken; the posted
                        ' object is returned so the fields stay filled.
                        ViewBag.IsPresent = "Ce type source de menace est déjà définie."
                        Return View(src)
                    End If
                Else
                    Return View()
                End If

            Catch ex As Exception
                ' For any exception the Create view is shown without a model, and the inner
                ' exception text is added to the log message beside the exception itself.
                log.Fatal("Erreur lors de la création d'un nouveau type de source de menace :" + src.Libelle + System.Environment.NewLine + "Inner exception :" + System.Environment.NewLine + If(ex.InnerException Is Nothing, "", ex.InnerException.ToString()), ex)
                Return View()
            End Try
        End Function

        '
        ' GET: SourceMenace/Edit
        Function Edit() As ActionResult
            log.Info(Session("Usr").ToString + " :Navigation vers la page d'édition des sources de menaces.")

            ' Rows are sorted by Libelle and the whole list goes to the Edit view, which shows
            ' them in one form.
            Dim lst AS List(Of SourceMenace) = context.SourceMenace.OrderBy(Function(x) x.Libelle).ToList()
            Return View(lst)
        End Function

        '
        ' POST: SourceMenace/Edit
        <HttpPost>
        Function Edit(ByVal id As Long(), ByVal Libelle As String(), ByVal Tooltip As String()) As ActionResult
            Try
                log.Info(Session("Usr").ToString + " :Mise à jour des sources de menaces.")

                Dim src As SourceMenace = Nothing
                Dim i As Integer = 0

                ' id, Libelle and Tooltip are parallel arrays: position i of each describes the
                ' same row, so i moves forward once per id. Example: id = {3, 7}, Libelle = {"A",
                ' "B"} sets row 3 to "A" and row 7 to "B".
                For Each _id As Long In id
                    ' An id with no matching row gives Nothing and is skipped, but i still moves
                    ' forward, so the rows after it stay aligned with their values.
                    src = context.SourceMenace.FirstOrDefault(Function(x) x.Id = _id)

                    ' Libelle is assigned only when it differs or was Nothing, so a row whose
                    ' values are unchanged is not marked as modified.
                    If src IsNot Nothing AndAlso (src.Libelle Is Nothing OrElse Not src.Libelle.Equals(Libelle(i))) Then
                        src.Libelle = Libelle(i)
                    End If

                    If src IsNot Nothing AndAlso (src.Tooltip Is Nothing OrElse Not src.Tooltip.Equals(Tooltip(i))) Then
                        src.Tooltip = Tooltip(i)
                    End If

                    ' Changes are saved once per row, so rows handled before a failure are already
                    ' stored when the catch block runs.
                    context.SaveChanges()
                    i = i + 1
                Next

                Return RedirectToAction("Edit")
            Catch ex As Exception
                log.Fatal("Une erreur est survenue lors de la mise à jour des sources de menaces." + System.Environment.NewLine + "Inner exception :" + System.Environment.NewLine + If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), ex)
                ' On error the Edit view is shown with no model.
                Return View()
            End Try
        End Function

        '
        ' GET: SourceMenace/Delete
        Function Delete() As ActionResult
            log.Info(Session("Usr").ToString + " :Navigation vers la page de suppression d'une source de menace.")

            ' Same sorted list as Edit, given to the Delete page so the user can pick the entry to
            ' remove.
            Dim lst As List(Of SourceMenace) = context.SourceMenace.OrderBy(Function(x) x.Libelle).ToList()
            Return View(lst)
        End Function

        '
        ' POST: SourceMenace/Delete
        <HttpPost()> _
        Function Delete(ByVal id As Integer, ByVal collection As FormCollection) As ActionResult
            Try
                log.Info(Session("Usr").ToString + " :Suppression d'une source de menace, iD :" & id)

                ' Every Traitement is loaded, and the source is removed from its
                ' ModificationNonDesiree, AccesIllegitime and DisparitionDonnee lists before the
                ' source row itself is deleted.
                For Each t As Traitement In context.Traitement.ToList()

                    If t.ModificationNonDesiree IsNot Nothing AndAlso t.ModificationNonDesiree.SourceMenace IsNot Nothing Then
                        ' ToList takes a copy, so Remove can change the real collection while the
                        ' loop walks the copy. Exit For removes only the first matching entry in
                        ' each collection.
                        Dim lst As List(Of SourceMenace) = t.ModificationNonDesiree.SourceMenace.ToList()
                        For Each source As SourceMenace In lst
                            If source.Id = id Then
                                t.ModificationNonDesiree.SourceMenace.Remove(source)
                                ' Each unlink is saved at once, so the unlinks done before a
                                ' failure stay stored.
                                context.SaveChanges()
                                Exit For
                            End If
                        Next
                    End If

                    ' Same unlink step for the AccesIllegitime category.
                    If t.AccesIllegitime IsNot Nothing AndAlso t.AccesIllegitime.SourceMenace IsNot Nothing Then
                        Dim lst As List(Of SourceMenace) = t.AccesIllegitime.SourceMenace.ToList()
                        For Each source As SourceMenace In lst
                            If source.Id = id Then
                                t.AccesIllegitime.SourceMenace.Remove(source)
                                context.SaveChanges()
                                Exit For
                            End If
                        Next
                    End If

                    ' Same unlink step for the DisparitionDonnee category.
                    If t.DisparitionDonnee IsNot Nothing AndAlso t.DisparitionDonnee.SourceMenace IsNot Nothing Then
                        Dim lst As List(Of SourceMenace) = t.DisparitionDonnee.SourceMenace.ToList()
                        For Each source As SourceMenace In lst
                            If source.Id = id Then
                                t.DisparitionDonnee.SourceMenace.Remove(source)
                                context.SaveChanges()
                                Exit For
                            End If
                        Next
                    End If

                Next

                ' The source row is deleted only after all links to it are removed. An unknown id
                ' makes FirstOrDefault return Nothing, and Entity Framework's Remove throws on
                ' Nothing, which leads to the catch block.
                context.SourceMenace.Remove(context.SourceMenace.FirstOrDefault(Function(x) x.Id = id))
                context.SaveChanges()
                ' Session flag that outlives the redirect back to the Delete page.
                Session("Supprime") = True
                Return RedirectToAction("Delete", "SourceMenace")
            Catch ex As Exception
                ' This handler logs at Error level, while the other handlers in this controller
                ' use Fatal.
                log.Error("Erreur lors de la suppression d'une source de menace, ID :" & id & System.Environment.NewLine + "Inner exception :" + System.Environment.NewLine + If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), ex)
                Return View()
            End Try
        End Function

    End Class

    ''' <summary>
    ''' Controller for the SourceRisque reference list, built like SourceMenaceController: Create
    ''' checks for an existing Libelle, Edit updates rows from parallel form arrays, and Delete
    ''' unlinks the entry from each Traitement before removing it.
    ''' </summary>
    Public Class SourceRisqueController
        Inherits System.Web.Mvc.Controller
        ''' <summary>
        ''' Context owned by this controller instance and used by every action.
        ''' </summary>
        Private context As RegistreTraitementContext = New RegistreTraitementContext()

        ''' <summary>
        ''' Shared logger named after this controller type.
        ''' </summary>
        Public Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

        '
        ' GET: /SourceRisque/Create
        Function Create() As ActionResult
            ' Session("Usr") must already be set, because ToString is called on it.
            log.Info(Session("Usr").ToString + " :Navigation vers la page de création d'une nouvelle source de risque.")
            Return View()
        End Function

        '
        ' POST: /SourceRisque/Create
        <HttpPost()> _
        Function Create(ByVal src As SourceRisque, ByVal collection As FormCollection) As ActionResult
            Try
                Dim isPresent As Boolean = False
                log.Info(Session("Usr").ToString + " :Création d'une nouvelle source de risque :" + src.Libelle)

                ' An invalid model is returned to the form with the values the user posted.
                If Not ModelState.IsValid Then
                    log.Error("Le modèle n'est pas valide.")
                    Return View(src)
                End If

                If src IsNot Nothing Then
                    ' In-memory comparison with String.Equals is case-sensitive, so Libelle values
                    ' that differ only in letter case are both accepted.
                    Dim lst As List(Of SourceRisque) = context.SourceRisque.ToList()
                    For Each p In lst
                        If p.Libelle.Equals(src.Libelle) Then
                            isPresent = True
                            Exit For
                        End If
                    Next

                    If Not isPresent Then
                        context.SourceRisque.Add(src)
                        context.SaveChanges()

                        ' Flag kept in session across the redirect that follows a successful save.
                        Session("Ajout") = True
                        Return RedirectToAction("Create")
                    Else
                        log.Warn("Ce type de source de risque est déjà définie.")
                        ' Duplicate Libelle: the form is shown again with this message and the
                        ' posted values.
                        ViewBag.IsPresent = "Ce type de source de risque est déjà défini."
                        Return View(src)
                    End If

                Else
                    Return View()
                End If

            Catch ex As Exception
                ' On failure the Create view is shown without a model; the inner exception text is
                ' logged as well.
                log.Fatal("Erreur lors de la création d'une source de risque :" + src.Libelle + System.Environment.NewLine + "Inner exception :" + System.Environment.NewLine + If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), ex)
                Return View()
            End Try
        End Function

        '
        ' GET: SourceRisque/Edit
        Function Edit() As ActionResult
            log.Info(Session("Usr").ToString + " :Navigation vers la page d'édition pour les sources de risques.")

            ' Rows sorted by Libelle for the edit form.
            Dim lst As List(Of SourceRisque) = context.SourceRisque.OrderBy(Function(x) x.Libelle).ToList()
            Return View(lst)
        End Function

        '
        ' POST: SourceRisque/Edit
        <HttpPost>
        Function Edit(ByVal id As Long(), ByVal Libelle As String(), ByVal Tooltip As String()) As ActionResult
            Try
                log.Info(Session("Usr").ToString + " :Mise à jours des sources de risque.")

                Dim src As SourceRisque = Nothing

                ' Index into the parallel Libelle and Tooltip arrays, moved forward once per id.
                Dim i = 0
                For Each _id As Long In id

                    ' Ids with no matching row give Nothing and are skipped by the checks below.
                    src = context.SourceRisque.FirstOrDefault(Function(x) x.Id = _id)

                    ' Assigned only when the value differs or was Nothing.
                    If src IsNot Nothing AndAlso (src.Libelle Is Nothing OrElse Not src.Libelle.Equals(Libelle(i))) Then
                        src.Libelle = Libelle(i)
                    End If

                    If src IsNot Nothing AndAlso (src.Tooltip Is Nothing OrElse Not src.Tooltip.Equals(Tooltip(i))) Then
                        src.Tooltip = Tooltip(i)
                    End If

                    ' One save per row, so an exception leaves earlier rows already updated.
                    context.SaveChanges()
                    i = i + 1
                Next

                Return RedirectToAction("Edit")
            Catch ex As Exception
                log.Fatal("Erreur lors de la mise à jour des sources de risque." & System.Environment.NewLine + "Inner exception :" + System.Environment.NewLine + If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), ex)
                Return View()
            End Try
        End Function

        '
        ' GET: SourceRisque/Delete
        Function Delete() As ActionResult
            log.Info(Session("Usr").ToString + " :Navigation vers la page de suppression d'une source de risque.")
            ' List for the Delete page, sorted by Libelle.
            Dim lst As List(Of SourceRisque) = context.SourceRisque.OrderBy(Function(x) x.Libelle).ToList()
            Return View(lst)
        End Function

        '
        ' POST: SourceRisque/Delete
        <HttpPost()> _
        Function Delete(ByVal id As Integer, ByVal collection As FormCollection) As ActionResult
            Try
                log.Info(Session("Usr").ToString + " :Supression d'une source de risque :" & id)

                ' Every Traitement is scanned, and the source is unlinked from all three
                ' categories so that no association still points to it when the row is deleted.
                For Each t As Traitement In context.Traitement.ToList()

                    If t.ModificationNonDesiree IsNot Nothing AndAlso t.ModificationNonDesiree.SourceRisque IsNot Nothing Then
                        ' The copy made by ToList lets Remove change the original collection
                        ' during the loop.
                        Dim lst As List(Of SourceRisque) = t.ModificationNonDesiree.SourceRisque.ToList()
                        For Each source As SourceRisque In lst
                            If source.Id = id Then
                                t.ModificationNonDesiree.SourceRisque.Remove(source)
                                context.SaveChanges()
                                Exit For
                            End If
                        Next
                    End If

                    ' Same unlink step for AccesIllegitime.
                    If t.AccesIllegitime IsNot Nothing AndAlso t.AccesIllegitime.SourceRisque IsNot Nothing Then
                        Dim lst As List(Of SourceRisque) = t.AccesIllegitime.SourceRisque.ToList()
                        For Each source As SourceRisque In lst
                            If source.Id = id Then
                                t.AccesIllegitime.SourceRisque.Remove(source)
                                context.SaveChanges()
                                Exit For
                            End If
                        Next
                    End If

                    ' Same unlink step for DisparitionDonnee.
                    If t.DisparitionDonnee IsNot Nothing AndAlso t.DisparitionDonnee.SourceRisque IsNot Nothing Then
                        Dim lst As List(Of SourceRisque) = t.DisparitionDonnee.SourceRisque.ToList()
                        For Each source As SourceRisque In lst
                            If source.Id = id Then
                                t.DisparitionDonnee.SourceRisque.Remove(source)
                                context.SaveChanges()
                                Exit For
                            End If
                        Next
                    End If

                Next

                ' Deleted only after every link is gone; an id with no match leads to the catch
                ' block.
                context.SourceRisque.Remove(context.SourceRisque.FirstOrDefault(Function(x) x.Id = id))
                context.SaveChanges()
                Session("Supprime") = True
                ' The redirect names the controller explicitly, unlike the other redirects.
                Return RedirectToAction("Delete", "SourceRisque")
            Catch ex As Exception
                ' The Delete view is shown without a model after a failure.
                log.Fatal("Erreur lors de la suppression d'une source de risque." + System.Environment.NewLine + "Inner exception :" + System.Environment.NewLine + If(ex.InnerException Is Nothing, "", ex.InnerException.ToString), ex)
                Return View()
            End Try
        End Function

    End Class
End Namespace
