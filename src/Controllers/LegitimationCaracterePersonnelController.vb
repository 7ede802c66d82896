Imports System.Web.Mvc
Imports log4net

Namespace Controllers
''' <summary>
''' MVC controller managing the legal bases for personal data (LegitimationCaracterePersonnel) with
''' the same create, edit and delete flow as the severity controller. On delete, the Traitement
''' records that reference the base are moved to another base.
''' </summary>
Public Class LegitimationCaracterePersonnelController
    Inherits System.Web.Mvc.Controller
    ''' <summary>
    ''' Created in the constructor and used by every action of this controller instance.
    ''' </summary>
    Private context As RegistreTraitementContext
    Public Shared ReadOnly log As ILog = LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    Public Sub New()
        context = New RegistreTraitementContext
    End Sub
    '**
    '* Création d'une base légale pour les caractère à donnés personnels
    '*
    '**
    Function Create() As ActionResult

            ' Requires Session("Usr") to be set, or ToString throws.
            log.Info(Session("Usr").ToString & " :Navigation vers la page de création d'une base de légitimation pour les données à caractère personnel.")
            Return View()
        End Function

    <HttpPost>
    Function Create(base As LegitimationCaracterePersonnel, ByVal collection As FormCollection) As ActionResult
        Dim trouve As Boolean = False
        ' Runs before the Try, so a Nothing base or an empty session is not handled by the Catch.
        log.Info(Session("Usr").ToString & " :Création d'une base de légitimation pour les données à caractère personnel :" & base.Libelle)
        Try
            If (ModelState.IsValid) Then
                If (Not base Is Nothing) Then
                    ' Labels are compared in lowercase, so a base that differs only by case counts
                    ' as already present.
                    Dim bases As List(Of LegitimationCaracterePersonnel) = context.LegitimationCaracterePersonnel.ToList
                    For Each l As LegitimationCaracterePersonnel In bases
                        If l.Libelle.ToLower.Equals(base.Libelle.ToLower) Then
                            trouve = True
                            Exit For
                        End If
                    Next
                    If trouve = False Then
                        context.LegitimationCaracterePersonnel.Add(base)
                        context.SaveChanges()
                        Session("Ajout") = True
                        Return RedirectToAction("Create")
                    Else
                        log.Warn("Cette base de légitimation pour les données à caractère personnel")
                        ' The duplicate message goes into ViewBag, and execution continues to
                        ' Return View() without a model.
                        ViewBag.IsPresent = "Cette base de légitimation est déjà définie."
                    End If
                End If
            Else
                log.Error("Le modèle n'est pas correct.")
                ' Returns the posted base so the invalid form is shown again with its input.
                Return View(base)
            End If
            Return View()
        Catch ex As Exception
            log.Fatal("Erreur lors de la création d'une base de légitimation pour les données à caractère personnel :" & base.Libelle & System.Environment.NewLine & "Inner exception :" & If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), (ex))
            Return View()
        End Try
    End Function

    Function Edit() As ActionResult

        log.Info(Session("Usr").ToString & " :Navigation vers la page Edition pour les bases de légitimation pour les données à caractère personnel.")
        Return View(context.LegitimationCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList)
    End Function

    '**
    '* Mise à jours des base l'égale pour les caractère à donnés personnels.
    '*
    '**
    <HttpPost>
    Function Edit(ByVal id() As Long, ByVal Libelle() As String, ByVal Tooltip() As String) As ActionResult
        Dim base As LegitimationCaracterePersonnel = Nothing
        Dim compteur As Integer = 0
        Try
            log.Info(Session("Usr").ToString & " : Mise à jours des bases de légitimation pour les données à caractère personnel.")
            ' Same parallel-array rule as the severity edit: Libelle(compteur) and
            ' Tooltip(compteur) apply to id(compteur), and a missing id still advances the
            ' counter.
            For Each i As Long In id
                base = context.LegitimationCaracterePersonnel.FirstOrDefault(Function(x) x.Id = i)
                    If base IsNot Nothing AndAlso (base.Libelle Is Nothing OrElse Not base.Libelle.Equals(Libelle(compteur))) Then
                        base.Libelle = Libelle(compteur)
                    End If
                    If base IsNot Nothing AndAlso (base.Tooltip Is Nothing OrElse Not base.Tooltip.Equals(Tooltip(compteur))) Then
                        base.Tooltip = Tooltip(compteur)
                    End If
                    ' Saves after each row, so rows handled before a failure remain saved.
                    context.SaveChanges()
                    compteur = compteur + 1
                Next
                Return RedirectToAction("Edit")
        Catch ex As Exception
            ' Only the exception object is logged here, with no label or inner-exception text in
            ' the message.
            log.Fatal("Erreur lors de la mise à jours des bases de légitimation des données à caractère personnel.", ex)
            Return View()
        End Try
    End Function

        Function Delete() As ActionResult

            log.Info(Session("Usr").ToString & " :Navigation vers la page de suppression des bases de légitimation des données à caractère personnel.")
            Return View(context.LegitimationCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList)
        End Function

        '**
        '* Suppression d'une base de légitimation pour les données à caractère personnel.
        '*
        '**
        <HttpPost>
    Function Delete(base As LegitimationCaracterePersonnel) As ActionResult
        Try

            log.Info(Session("Usr").ToString & " :Suppression d'une base de légitimation pour les données à caractère personnel :" & base.Libelle)
            ' Each Traitement has a single reference to a base, which is moved before the base is
            ' deleted.
            Dim traites As List(Of Traitement) = context.Traitement.ToList
            For Each t As Traitement In traites
                If t.IdLegitimationPersonnel = base.Id Then
                    ' Count runs against the database. With only one base, no replacement is
                    ' chosen.
                    If (context.LegitimationCaracterePersonnel.Count > 1) Then
                        ' The replacement is the first base by label, or the second one when the
                        ' first is the base being deleted.
                        If (context.LegitimationCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList(0).Id = base.Id) Then
                            t.IdLegitimationPersonnel = context.LegitimationCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList(1).Id
                        Else
                            t.IdLegitimationPersonnel = context.LegitimationCaracterePersonnel.OrderBy(Function(x) x.Libelle).ToList(0).Id
                        End If
                    End If
                        ' This call sits outside the Count check, so it also runs when the
                        ' reference was left unchanged.
                        context.SaveChanges()
                    End If
            Next

                ' Reloads the tracked entity by Id, because the posted base is detached.
                context.LegitimationCaracterePersonnel.Remove(context.LegitimationCaracterePersonnel.FirstOrDefault(Function(x) x.Id = base.Id))
                context.SaveChanges()
                Session("Supprime") = True
                Return RedirectToAction("Delete", "LegitimationCaracterePersonnel")
            Catch ex As Exception
                log.Fatal("Erreur lors de la suppression d'une base de légitimation pour les données à caractère personnel." & System.Environment.NewLine & "Inner exception :" & If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), (ex))
            ' Unlike the severity controller, the failure view is returned without the list model.
            Return View()
        End Try
    End Function
End Class
End Namespace
