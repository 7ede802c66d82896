Imports System.Web.Mvc
Imports log4net

Namespace Controllers
    ''' <summary>
    ''' MVC controller that creates, edits and deletes severity (Gravite) records through its own
    ''' RegistreTraitementContext, logging every action under the user name held in Session("Usr").
    ''' When a severity is deleted, references to it held by Traitement records are first moved to
    ''' another severity.
    ''' </summary>
    Public Class GraviteController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' Created in the constructor and shared by every action of this controller instance, so
        ''' entities loaded in one step stay tracked for the later SaveChanges calls.
        ''' </summary>
        Private context As RegistreTraitementContext
        Public Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

        Public Sub New()
            context = New RegistreTraitementContext
        End Sub

        '**
        '* Création d'une gravité.
        '*
        '**
        Function Create() As ActionResult

            ' Session("Usr") must hold a value, because calling ToString on Nothing throws here,
            ' outside any Try.
            log.Info(Session("Usr").ToString & " :Navigation vers la page de création d'une gravité de réalisation d'un risque.")
            Return View()
        End Function

        <HttpPost>
        Function Create(grv As Gravite, ByVal collection As FormCollection) As ActionResult
            ' Set when an existing label matches the posted one, ignoring case.
            Dim trouve As Boolean = False

            ' This log call is outside the Try, so a Nothing grv or a missing session value raises
            ' an exception here that the Catch below does not handle.
            log.Info(Session("Usr").ToString & " :Création d'une gravité de réalisation d'un risque :" & grv.Libelle)
            Try
                If (ModelState.IsValid) Then
                    If (Not grv Is Nothing) Then
                        ' Loads every severity into memory and compares lowercased labels, so
                        ' "Haute" and "HAUTE" are treated as the same label and the second one is
                        ' not added.
                        Dim gravites As List(Of Gravite) = context.Gravite.ToList
                        For Each g As Gravite In gravites
                            If g.Libelle.ToLower.Equals(grv.Libelle.ToLower) Then
                                trouve = True
                                Exit For
                            End If
                        Next
                        If trouve = False Then
                            context.Gravite.Add(grv)
                            context.SaveChanges()
                            ' The flag stays in the session for the next request; the redirect
                            ' then shows an empty GET Create form.
                            Session("Ajout") = True

                            Return RedirectToAction("Create")
                        Else
                            log.Warn("Ce type de gravité est déjà définie :" & grv.Libelle)
                            ' For a duplicate, the message goes into ViewBag and execution falls
                            ' through to Return View() with no model.
                            ViewBag.IsPresent = "Ce type de gravité est déjà définie."
                        End If
                    End If
                Else
                    log.Error("Le modèle n'est pas correct.")
                    ' Returns the posted object so the invalid form is shown again with its
                    ' values.
                    Return View(grv)
                End If
                Return View()
            Catch ex As Exception
                ' grv.Libelle is read here, so a Nothing grv makes the Catch block itself throw.
                log.Fatal("Erreur lors de la création d'une gravité de réalisation d'une risque :" & grv.Libelle & System.Environment.NewLine & "Inner exception :" & System.Environment.NewLine & If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), (ex))
                Return View()
            End Try
        End Function

        Function Edit() As ActionResult

            log.Info(Session("Usr").ToString & " :Navigation vers la page édition d'une gravité de réalisation d'un risque.")
            ' Ordered by label, the same order that Delete uses to pick a replacement severity.
            Return View(context.Gravite.OrderBy(Function(x) x.Libelle).ToList)
        End Function

        '**
        '* Edition des gravites d'un risque.
        '*
        '**
        <HttpPost>
        Function Edit(ByVal id() As Long, ByVal Libelle() As String, ByVal Tooltip() As String) As ActionResult
            ' id, Libelle and Tooltip are parallel arrays indexed by compteur, so Libelle(k) and
            ' Tooltip(k) belong to id(k). If either array is shorter than id, an index error is
            ' raised and handled by the Catch.
            Dim grv As Gravite = Nothing
            Dim compteur As Integer = 0
            Try
                log.Info(Session("Usr").ToString & " :Edition des gravités pour la réalisation d'un risque.")
                For Each gs As Long In id
                    ' An unknown id gives Nothing and changes nothing, but compteur still
                    ' advances, which keeps the three arrays aligned.
                    grv = context.Gravite.FirstOrDefault(Function(x) x.Id = gs)

                    ' The value is assigned only when it differs or the stored value is Nothing,
                    ' so unchanged rows are not marked as modified.
                    If grv IsNot Nothing AndAlso (grv.Libelle Is Nothing OrElse Not grv.Libelle.Equals(Libelle(compteur))) Then
                        grv.Libelle = Libelle(compteur)
                    End If
                    If grv IsNot Nothing AndAlso (grv.Tooltip Is Nothing OrElse Not grv.Tooltip.Equals(Tooltip(compteur))) Then
                        grv.Tooltip = Tooltip(compteur)
                    End If
                    ' Changes are saved once per row, so rows before a failing one are already
                    ' committed.
                    context.SaveChanges()
                    compteur = compteur + 1
                Next
                Return RedirectToAction("Edit")
            Catch ex As Exception
                log.Fatal("Erreur lors de la mise à jours d'une gravité de réalisation d'un risque." & System.Environment.NewLine & "Inner exception :" & System.Environment.NewLine & If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), (ex))
                Return View()
            End Try
        End Function

        Function Delete() As ActionResult

            log.Info(Session("Usr").ToString & " :Navigation vers la page de suppression d'une gravité de réalisation d'un risque.")
            Return View(context.Gravite.OrderBy(Function(x) x.Libelle).ToList)
        End Function

        '**
        '* Suppression d'une graviste pour la réalisation d'un risque.
        '*
        '**
        <HttpPost>
        Function Delete(grv As Gravite) As ActionResult
            Try

                log.Info(Session("Usr").ToString & " :Suppression d'une gravité de réalisation d'un risque :" & grv.Libelle)
                ' Every Traitement is scanned. Each of its three sub-objects that points at the
                ' severity being deleted is moved to another severity before the removal.
                Dim traites As List(Of Traitement) = context.Traitement.ToList
                For Each t As Traitement In traites
                    If Not t.DisparitionDonnee Is Nothing Then
                        If t.DisparitionDonnee.IdGravite = grv.Id Then
                            ' A replacement is chosen only when more than one severity exists.
                            ' Otherwise the reference keeps pointing at the severity being
                            ' removed.
                            If (context.Gravite.ToList.Count > 1) Then
                                ' The replacement is the first severity by label, or the second
                                ' one if the first is the one being deleted. With "Faible",
                                ' "Forte" and "Moyenne", deleting "Faible" picks "Forte", while
                                ' deleting "Moyenne" picks "Faible".
                                If (context.Gravite.OrderBy(Function(x) x.Libelle).ToList(0).Id = grv.Id) Then
                                    t.DisparitionDonnee.IdGravite = context.Gravite.OrderBy(Function(x) x.Libelle).ToList(1).Id
                                Else
                                    t.DisparitionDonnee.IdGravite = context.Gravite.OrderBy(Function(x) x.Libelle).ToList(0).Id
                                End If
                                context.SaveChanges()
                            End If
                        End If
                    End If
                    ' Same replacement rule as above, applied to the illegitimate-access
                    ' sub-object.
                    If Not t.AccesIllegitime Is Nothing Then
                        If t.AccesIllegitime.IdGravite = grv.Id Then
                            If (context.Gravite.ToList.Count > 1) Then
                                If (context.Gravite.OrderBy(Function(x) x.Libelle).ToList(0).Id = grv.Id) Then
                                    t.AccesIllegitime.IdGravite = context.Gravite.OrderBy(Function(x) x.Libelle).ToList(1).Id
                                Else
                                    t.AccesIllegitime.IdGravite = context.Gravite.OrderBy(Function(x) x.Libelle).ToList(0).Id
                                End If
                                context.SaveChanges()
                            End If
                        End If
                    End If
                    ' Same replacement rule as above, applied to the unwanted-modification
                    ' sub-object.
                    If Not t.ModificationNonDesiree Is Nothing Then
                        If t.ModificationNonDesiree.IdGravite = grv.Id Then
                            If (context.Gravite.ToList.Count > 1) Then
                                If (context.Gravite.OrderBy(Function(x) x.Libelle).ToList(0).Id = grv.Id) Then

                                    t.ModificationNonDesiree.IdGravite = context.Gravite.OrderBy(Function(x) x.Libelle).ToList(1).Id

                                Else
                                    t.ModificationNonDesiree.IdGravite = context.Gravite.OrderBy(Function(x) x.Libelle).ToList(0).Id

                                End If
                                context.SaveChanges()
                            End If
                        End If
                    End If
                Next


                ' The tracked entity is fetched again by Id, because the posted grv is not
                ' attached to the context. If no row has that Id, Remove receives Nothing and the
                ' Catch handles the resulting exception.
                context.Gravite.Remove(context.Gravite.FirstOrDefault(Function(x) x.Id = grv.Id))
                context.SaveChanges()
                Session("Supprime") = True
                Return RedirectToAction("Delete", "Gravite")
            Catch ex As Exception
                log.Fatal("Erreur lors de la suppression d'une gravité de réalisation d'un risque :" & grv.Libelle & System.Environment.NewLine & "Inner exception :" & If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()), (ex))
                ' After a failure, the delete page is shown again with the current list, ordered
                ' by label.
                Return View(context.Gravite.OrderBy(Function(x) x.Libelle).ToList)
            End Try
        End Function

    End Class
End Namespace
