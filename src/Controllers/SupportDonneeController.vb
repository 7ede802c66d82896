Imports System.Data.Entity
Imports System.Web.Mvc
Namespace Controllers
''' <summary>
''' Serves the pages that add, bulk-edit and delete data storage supports; every action reads and
''' writes through the single context field below.
''' </summary>
Public Class SupportDonneeController
    Inherits System.Web.Mvc.Controller
    ''' <summary>
    ''' One shared logger named after the declaring type; each action tags its message with the
    ''' session user, so Session("Usr") must be set before any of these pages is reached.
    ''' </summary>
    Public Shared ReadOnly log As log4net.ILog = log4net.LogManager.GetLogger(System.Reflection.MethodBase.GetCurrentMethod.DeclaringType)

    ''' <summary>
    ''' Each controller instance has one context, so SaveChanges in an action persists whatever that
    ''' action has changed through it.
    ''' </summary>
    Private context As New RegistreTraitementContext
    ''Controleur utilisé pour la création des différents types de support des données

    Function Create() As ActionResult
        log.Info(Session("Usr").ToString + " :Navigation vers la page Index des supports de conservation des données.")
        Return View()
    End Function
    <HttpPost>
    <ValidateAntiForgeryToken>
    Function Create(support As SupportDonnee) As ActionResult
        log.Info(Session("Usr").ToString + " :Création d'un nouveau type de support de conservation des données :" + support.Libelle)
        Dim isUsed As Boolean = False
        Try
            If ModelState.IsValid Then
                If support IsNot Nothing Then
                    ' The duplicate check loads every support and compares labels after ToLower,
                    ' so "Papier" and "papier" count as the same and the second is refused.
                    Dim oldSupports As List(Of SupportDonnee) = context.SupportDonnee.ToList
                    For Each oldsupport In oldSupports
                        If oldsupport.Libelle.ToLower.Equals(support.Libelle.ToLower) Then
                            isUsed = True
                            Exit For
                        End If
                    Next
                    If Not isUsed Then
                        context.SupportDonnee.Add(support)
                        context.SaveChanges()
                        ' The flag goes in the session because the redirect starts a new request,
                        ' and the GET Create page is then rendered from that request.
                        Session("Ajout") = True

                        Return RedirectToAction("Create")
                    Else
                        log.Warn("Ce support de donnée est déjà défini.")
                        ' A duplicate is not saved: the form is shown again, empty, with this
                        ' message in ViewBag.
                        ViewBag.IsPresent = "Ce support de donnée est déjà défini."
                    End If
                End If
            Else
                log.Error("Le modèle n'est pas valide.")
                Return View(support)
            End If
            ' Reached on a duplicate label or when no support was posted.
            Return View()
        Catch ex As Exception
            log.Fatal("Erreur lors de la création d'un nouveau type de support de conservation des données :" + support.Libelle + Environment.NewLine + "Inner exception :" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
            Return View()
        End Try
    End Function
    Function Edit() As ActionResult
        log.Info(Session("Usr").ToString + " :Navigation vers la page d'édition des types de support pour la conservation des données.")
        Return View(context.SupportDonnee.OrderBy(Function(x) x.Libelle).ToList)
    End Function
    <HttpPost>
    <ValidateAntiForgeryToken>
    Function Edit(id() As Long, Libelle() As String, Tooltip() As String) As ActionResult
        Try
            log.Info(Session("Usr").ToString + " :Mise à jours des types de support de conservation des données.")
            Dim modif As SupportDonnee = Nothing
            Dim i As Integer = 0
            For Each item In id
                modif = context.SupportDonnee.FirstOrDefault(Function(x) x.Id = item)
                ' A field is assigned only when it is Nothing or differs by case-sensitive Equals,
                ' so changing "papier" to "Papier" is still written.
                If modif IsNot Nothing AndAlso (modif.Libelle Is Nothing OrElse Not modif.Libelle.Equals(Libelle(i))) Then
                    modif.Libelle = Libelle(i)
                End If
                If modif IsNot Nothing AndAlso (modif.Tooltip Is Nothing OrElse Not modif.Tooltip.Equals(Tooltip(i))) Then
                    modif.Tooltip = Tooltip(i)
                End If
                ' Saving once per row means the rows handled before an exception stay saved when
                ' the catch block re-displays the list.
                context.SaveChanges()
                i += 1
            Next

            Return RedirectToAction("Edit")
        Catch ex As Exception
            log.Fatal("Erreur lors de la mise à jours des types de support de conservation des données." + Environment.NewLine + "Inner exception :" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
            Return View(context.SupportDonnee.OrderBy(Function(x) x.Libelle).ToList)
        End Try
    End Function
    Function Delete(Supprimer As String) As ActionResult
        log.Info(Session("Usr").ToString)
        Return View(context.SupportDonnee.OrderBy(Function(x) x.Libelle).ToList)
    End Function
    <HttpPost>
    <ValidateAntiForgeryToken>
    Function Delete(support As SupportDonnee) As ActionResult
        Try
            log.Info(Session("Usr").ToString + " :Suppression d'un type de support de conservation des données :" + support.Libelle)
            ' Before the support row is removed, the support is taken out of every treatment whose
            ' SupportDonnee collection contains it, saving after each treatment.
            Dim treatments = context.Traitement.ToList
            For Each traitement In treatments
                If traitement.SupportDonnee.Contains(support) Then
                    traitement.SupportDonnee.Remove(support)
                    context.SaveChanges()
                End If
            Next

            ' The entity to remove is fetched again by Id, so the object passed to Remove is one
            ' the context loaded.
            context.SupportDonnee.Remove(context.SupportDonnee.FirstOrDefault(Function(x) x.Id = support.Id))
            context.SaveChanges()
            ' As in Create, a session flag marks the success for the page reached by the redirect.
            Session("Supprime") = True
            Return RedirectToAction("Delete", "SupportDonnee")
        Catch ex As Exception
            log.Fatal("Erreur lors la suppression d'un type de support de conservation des données :" + support.Libelle + Environment.NewLine + "Inner exception :" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
            Return View()
        End Try
    End Function
End Class
End Namespace
