Imports System.Web.Mvc

Namespace Controllers_Incident
    Public Class CauseIncidentController
        Inherits System.Web.Mvc.Controller
        ''' <summary>
        ''' The context is created with the controller, so every action of one controller instance
        ''' shares it and its tracked entities.
        ''' </summary>
        Private ctx As New IncidentContext
        ' Import du logger log4net.
        Public Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)
        Function Index() As ActionResult
            ' Every logged message is prefixed with the value stored under "Usr" in the session,
            ' converted with ToString.
            log.Info(Session("Usr").ToString & " :" & "Navigation vers l'index des causes d'incident.")
            Return View()
        End Function

        ''' <summary>
        ''' The id argument is not used, and no model is passed to the view.
        ''' </summary>
        Function Details(id As Integer) As ActionResult
            Return View()
        End Function

        Function Create() As ActionResult
            log.Info(Session("Usr").ToString & " :" & "Navigation vers la page de création d'une nouvelle cause d'incident.")
            Return View()
        End Function

        <HttpPost()>
        Function Create(cause As CauseIncident) As ActionResult
            Try
                log.Info(Session("Usr").ToString & " :" & "Création d'une nouvelle cause d'incident :" & cause.Libelle)
                ' When the model state is invalid, nothing is added or saved, but the action still
                ' redirects to the Traitement index just as it does after a successful save.
                If ModelState.IsValid Then
                    ctx.CauseIncident.Add(cause)
                    ctx.SaveChanges()
                End If
                Return RedirectToAction("Index", "Traitement")
            Catch ex As System.Data.Entity.Validation.DbEntityValidationException

                ' All validation failures are joined into one line: each entity's type and state,
                ' followed by its "- Property: …, Error: …" pairs, with no line breaks between
                ' them.
                Dim outputLines As String = String.Empty

                For Each eve In ex.EntityValidationErrors

                    outputLines = outputLines & "Entity of type  " & eve.Entry.Entity.[GetType]().Name & "  in state  " & eve.Entry.State & " has the following validation errors:"

                    For Each ve In eve.ValidationErrors
                        outputLines = outputLines & "- Property:  " & ve.PropertyName & ", Error:  " & ve.ErrorMessage & " "
                    Next
                Next

                log.Fatal(outputLines, ex)

                ' The view is returned without a model after a failed save.
                Return View()

            Catch ex As Exception
                log.Fatal("Erreur lors de la création d'une cause d'incident :" & cause.Libelle & Environment.NewLine & "Inner exception :" & Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
                Return View()
            End Try

        End Function

        Function Edit() As ActionResult
            log.Info(Session("Usr").ToString & " :" & "Navigation vers la page Edit des causes d'incidents.")
            ' Causes are listed in ascending Libelle order.
            Return View(ctx.CauseIncident.OrderBy(Function(x) x.Libelle).ToList)
        End Function

        <HttpPost()>
        Function Edit(id() As Long, Libelle() As String) As ActionResult
            Dim i As Integer
            Dim elt As CauseIncident = Nothing
            log.Info(Session("Usr").ToString & " :" & "Edition des causse d'incidents.")
            Try
                ' id and Libelle are read as parallel arrays: entry i of Libelle is the new label
                ' for the cause whose key is id(i).
                For i = 0 To id.Count - 1
                    ' The Long key is narrowed to Integer before it is compared with the entity
                    ' Id.
                    Dim idCause As Integer = id(i)
                    elt = ctx.CauseIncident.FirstOrDefault(Function(x) x.Id = idCause)

                    ' An empty or missing label, or an unknown id, leaves that cause unchanged
                    ' rather than clearing it.
                    If Not String.IsNullOrEmpty(Libelle(i)) AndAlso elt IsNot Nothing Then
                        elt.Libelle = Libelle(i)
                        ' Each rename is saved on its own, so renames saved before a later failure
                        ' remain stored.
                        ctx.SaveChanges()
                    End If
                Next
                Return RedirectToAction("Edit")
            Catch ex As System.Data.Entity.Validation.DbEntityValidationException

                Dim outputLines As String = String.Empty

                For Each eve In ex.EntityValidationErrors

                    outputLines = outputLines & "Entity of type  " & eve.Entry.Entity.[GetType]().Name & "  in state  " & eve.Entry.State & " has the following validation errors:"

                    For Each ve In eve.ValidationErrors
                        outputLines = outputLines & "- Property:  " & ve.PropertyName & ", Error:  " & ve.ErrorMessage & " "
                    Next
                Next

                log.Fatal(outputLines, ex)

                Return View()

            Catch ex As Exception
                log.Fatal("Erreur lors l'édition de causes d'incidents." & Environment.NewLine & "Inner exception :" & Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
                Return View()
            End Try
        End Function


        Function Delete() As ActionResult
            log.Info(Session("Usr").ToString & " :" & "Navigation vers la page de suppression d'une cause d'incident.")
            Return View(ctx.CauseIncident.OrderBy(Function(x) x.Libelle).ToList)
        End Function

        <HttpPost()>
        Function Delete(cause As CauseIncident) As ActionResult

            ' Every incident is loaded into memory and then filtered in the loop below, not in the
            ' query.
            Dim lst As List(Of Incident) = ctx.Incident.ToList
            log.Info(Session("Usr").ToString & " :" & "Suppression d'une cause d'incident :" & cause.Libelle)
            Try
                For Each elt As Incident In lst
                    ' Before the cause is removed, each incident that points to it is moved to
                    ' another cause.
                    If elt.IdCauseIncident = cause.Id Then
                        ' The replacement is the first cause in Libelle order, unless that is the
                        ' cause being deleted, in which case the second one is used. Example: with
                        ' causes A, B and C, deleting A moves its incidents to B, while deleting B
                        ' or C moves them to A. When only one cause exists, Item(1) is out of
                        ' range, and the general Catch below logs the exception.
                        If ctx.CauseIncident.OrderBy(Function(x) x.Libelle).ToList.Item(0).Id = cause.Id Then
                            elt.IdCauseIncident = ctx.CauseIncident.OrderBy(Function(x) x.Libelle).ToList.Item(1).Id
                        Else
                            elt.IdCauseIncident = ctx.CauseIncident.OrderBy(Function(x) x.Libelle).ToList.Item(0).Id
                        End If
                        ctx.SaveChanges()
                    End If

                Next
                ' Removal happens only after every reassignment has been saved. The entity is
                ' looked up again by Id so that the context removes an entity it tracks.
                ctx.CauseIncident.Remove(ctx.CauseIncident.FirstOrDefault(Function(x) x.Id = cause.Id))
                ctx.SaveChanges()
                ' The "Supprime" session flag is set only after the deletion has been saved, just
                ' before redirecting to the GET Delete page.
                Session("Supprime") = True
                Return RedirectToAction("Delete", "CauseIncident")

            Catch ex As System.Data.Entity.Validation.DbEntityValidationException

                Dim outputLines As String = String.Empty

                For Each eve In ex.EntityValidationErrors

                    outputLines = outputLines & "Entity of type  " & eve.Entry.Entity.[GetType]().Name & "  in state  " & eve.Entry.State & " has the following validation errors:"

                    For Each ve In eve.ValidationErrors
                        outputLines = outputLines & "- Property:  " & ve.PropertyName & ", Error:  " & ve.ErrorMessage & " "
                    Next
                Next

                log.Fatal(outputLines, ex)

                Return View()

            Catch ex As Exception
                ' The log message includes the inner exception text when there is one; otherwise
                ' that part is left empty.
                log.Fatal("Erreur lors de la suppression d'une cause d'incident :" & cause.Libelle & Environment.NewLine & "Inner exception :" & Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
                Return View()
            End Try
        End Function
    End Class
End Namespace
