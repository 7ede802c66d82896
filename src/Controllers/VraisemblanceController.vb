Option Explicit On

Imports System.Data.Entity.Validation
Imports System.Web.Mvc
Imports log4net

Namespace Controllers
Public Class VraisemblanceController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' One database context per controller instance, shared by every action below, so entities
    ''' loaded in one step of an action are the tracked objects later saved by the same action.
    ''' </summary>
    Private context As RegistreTraitementContext = New RegistreTraitementContext 'Connexion au context de la BDD
    ''' <summary>
    ''' Objet qui permet la gestion du fichier de log
    ''' </summary>
    Public Shared ReadOnly log As ILog = LogManager.GetLogger(Reflection.MethodBase.GetCurrentMethod().DeclaringType)

    ''' <summary>
    ''' Formulaire de création des types de vraisemblance
    ''' </summary>
    Function Create() As ActionResult
        ' Expects Session("Usr") to hold a value, since ToString is called on it directly; every
        ' action in this controller logs the same way.
        log.Info(Session("Usr").ToString + " :Navigation vers la création d'un type de vraisemblance de réalisation d'un risque.")
        Return View()
    End Function

    ''' <summary>
    ''' Post du formulaire de création des types de vraisemblance
    ''' </summary>
    ''' <param name="vrs">Formulaire de création des types de vraisemblance</param>
    ''' <param name="collection">FormCollection</param>
    <HttpPost>
    Function Create(ByVal vrs As Vraisemblance, ByVal collection As FormCollection) As ActionResult
        ' Set to True as soon as an existing row with the same label is found; it decides between
        ' inserting and showing a warning.
        Dim exist As Boolean = False
        ' The label is read before the model is checked, so the posted Vraisemblance must already
        ' be bound here.
        log.Info(Session("Usr").ToString + " :Création d'un nouveau type de vraisemblance de réalisation d'un risque :" + vrs.Libelle)
        Try
            ' When validation fails, the posted values go back to the form so the user can correct
            ' them.
            If Me.ModelState.IsValid() Then
                If vrs IsNot Nothing Then
                    ' Loads every row into memory and compares labels after ToLower, so the check
                    ' ignores case: with "Faible" stored, posting "FAIBLE" gives "faible" on both
                    ' sides and the insert is refused.
                    Dim lst = (From x In context.Vraisemblance).ToList()
                    'Parcours du modèle...
                    For Each item As Vraisemblance In lst
                        'La "vraisemblance" existe déjà
                        If item.Libelle.ToLower().Equals(vrs.Libelle.ToLower()) Then
                            exist = True
                            Exit For
                        End If
                    Next

                    'La "vraisemblance" n'existe pas...
                    If Not exist Then
                        ' Insert and save happen only when no duplicate label was found; the loop
                        ' above stops at the first match.
                        context.Vraisemblance.Add(vrs)
                        context.SaveChanges()
                        ' Flag read by the next page load after the redirect, which returns to the
                        ' GET form instead of re-rendering the POST result, so a browser refresh
                        ' does not post again.
                        Session("Ajout") = True
                        Return RedirectToAction("Create")
                    Else
                        log.Warn("Ce type de données est déjà défini.")
                        ' Duplicate case: no insert, the message goes to the view through ViewBag
                        ' and execution falls through to the empty form below.
                        ViewBag.IsPresent = "Ce type de données est déjà défini."
                    End If
                End If
            Else
                log.Error("Le modèle n'est pas valide.")
                Return View(vrs)
            End If

            ' Reached for a duplicate label or a null model, both of which render a blank form.
            Return View()

        Catch dbErr As DbEntityValidationException
            ' Builds one text from all Entity Framework validation failures, one header per entity
            ' followed by each property name and its error message, so the log shows which field
            ' was rejected.
            Dim msg As String = String.Empty
            For Each validationResult In dbErr.EntityValidationErrors
                msg = msg & "Entity of type  " & validationResult.Entry.Entity.[GetType]().Name & "  in state  " & validationResult.Entry.State & " has the following validation errors:"
                For Each [error] In validationResult.ValidationErrors
                    msg = msg & "- Property:  " & [error].PropertyName & ", Error:  " & [error].ErrorMessage & " "
                Next
            Next

            log.Fatal(msg, dbErr)
            Return View()
        Catch ex As Exception
            ' Logs the inner exception text as well, since database errors from Entity Framework
            ' often carry their detail there.
            log.Fatal("Erreur lors de l'ajout d'un nouveau type de vraisemblance de réalisation d'un risque :" & vrs.Libelle & Environment.NewLine & "Inner exception :" & Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
            Return View()
        End Try
    End Function

    ''' <summary>
    ''' Affiche les différents types de vraisemblance dans un formulaire pour mise à jours.
    ''' </summary>
    Function Edit() As ActionResult
        log.Info(Session("Usr").ToString + " :Navigation vers la page Edit des types de vraisemblance de réalisation d'un risque.")
        ' Rows are sorted by label; the POST Edit reads the form fields back as parallel arrays in
        ' the same order.
        Return View((From x In context.Vraisemblance Order By x.Libelle).ToList())
    End Function

    ''' <summary>
    ''' Permet la mise à jours de la base de données par rapport aux nouvelles valeurs passées en paramètre
    ''' </summary>
    ''' <param name="id">Tableau d'id des différentes classes "Vraisemblance" à modifier</param>
    ''' <param name="Libelle">Tableau de chaînes de caractères qui vont correspondre au nouveau libellé des différentes classes "Vraisemblance"</param>
    ''' <param name="Tooltip">Tableau de chaînes de caractères qui vont correspondre au nouveau Tooltip des différentes classes "Vraisemblance"</param>
    <HttpPost>
    Function Edit(ByVal id() As Long, ByVal Libelle() As String, ByVal Tooltip() As String) As ActionResult
        ' id, Libelle and Tooltip are parallel arrays: position cpt in each describes the same
        ' row, so the three must arrive with the same length and order.
        Dim v As Vraisemblance = Nothing
        Try
            log.Info(Session("Usr").ToString + " :Mise à jours des types de vraisemblance de réalistion d'un risque.")
            Dim cpt As Integer = 0
            For Each Cl As Long In id
                ' An id with no matching row leaves v Nothing; both updates are skipped, but cpt
                ' still advances so the next id stays aligned with its label and tooltip.
                v = context.Vraisemblance.FirstOrDefault(Function(x) x.Id = Cl)
                ' A field is assigned only when it is null or differs; Equals is case-sensitive,
                ' so changing "faible" to "Faible" counts as a change.
                If v IsNot Nothing AndAlso (v.Libelle Is Nothing OrElse Not v.Libelle.Equals(Libelle(cpt))) Then
                    v.Libelle = Libelle(cpt)
                End If
                If v IsNot Nothing AndAlso (v.Tooltip Is Nothing OrElse Not v.Tooltip.Equals(Tooltip(cpt))) Then
                    v.Tooltip = Tooltip(cpt)
                End If
                ' Saves after each row, so rows handled before a failing one stay committed.
                context.SaveChanges()
                cpt = cpt + 1
            Next

            Return RedirectToAction("Edit")
        Catch dbErr As DbEntityValidationException
            Dim msg As String = String.Empty
            For Each validationResult In dbErr.EntityValidationErrors
                msg = msg & "Entity of type  " & validationResult.Entry.Entity.[GetType]().Name & "  in state  " & validationResult.Entry.State & " has the following validation errors:"
                For Each [error] In validationResult.ValidationErrors
                    msg = msg & "- Property:  " & [error].PropertyName & ", Error:  " & [error].ErrorMessage & " "
                Next
            Next

            log.Fatal(msg, dbErr)
            ' Renders the view without a model after a validation failure on save.
            Return View()
        Catch ex As Exception
            log.Fatal("Erreur lors de la mise à jours des types de vraisemblance de réalisation d'un risque." & Environment.NewLine & "Inner exception :" & Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
            Return View()
        End Try
    End Function

    ''' <summary>
    ''' Affiche les différents types de vraisemblance dans un formulaire pour suppression.
    ''' </summary>
    Function Delete() As ActionResult
        log.Info(Session("Usr").ToString + " :Navigation vers la page Delete des types de vraisemblance de réalisation d'un risque.")
        Return View((From x In context.Vraisemblance Order By x.Libelle).ToList())
    End Function

    ''' <summary>
    ''' Permet de supprimer des "Vraisemblances" dans la base de données
    ''' </summary>
    ''' <param name="vrs">Classe "Vraisemblance"</param>
    <HttpPost>
    Function Delete(ByVal vrs As Vraisemblance) As ActionResult
        ' Before the row is removed, every Traitement that points to it is moved to another
        ' Vraisemblance.
        Try
            log.Info(Session("Usr").ToString + " :Suppression d'un type de vraisemblance de réalisation d'un risque :" + vrs.Libelle)

            ' Each of three sub-objects of a Traitement (DisparitionDonnee, AccesIllegitime,
            ' ModificationNonDesiree) is checked the same way. Its replacement is the first row in
            ' label order, or the second when the first is the one being deleted. Example: with
            ' "A" (Id 5) and "B" (Id 7), deleting Id 5 moves references to 7, and deleting Id 7
            ' moves them to 5.
            For Each trt As Traitement In (From t In context.Traitement).ToList()

                If trt.DisparitionDonnee IsNot Nothing AndAlso trt.DisparitionDonnee.IdVraisemblance = vrs.Id Then
                    ' With a single row left there is nothing to fall back on, so the reference is
                    ' not changed.
                    If (From x In context.Vraisemblance).ToList().Count > 1 Then
                        If (From x In context.Vraisemblance Order By x.Libelle).ToList()(0).Id = vrs.Id Then
                            trt.DisparitionDonnee.IdVraisemblance = (From x In context.Vraisemblance Order By x.Libelle).ToList()(1).Id
                        Else
                            trt.DisparitionDonnee.IdVraisemblance = (From x In context.Vraisemblance Order By x.Libelle).ToList()(0).Id
                        End If
                        context.SaveChanges()
                    End If
                End If

                ' Same replacement rule as above; here SaveChanges runs whenever the reference
                ' matched, even when no replacement was assigned.
                If trt.AccesIllegitime IsNot Nothing AndAlso trt.AccesIllegitime.IdVraisemblance = vrs.Id Then
                    If (From x In context.Vraisemblance).ToList().Count > 1 Then
                        If (From x In context.Vraisemblance Order By x.Libelle).ToList()(0).Id = vrs.Id Then
                            trt.AccesIllegitime.IdVraisemblance = (From x In context.Vraisemblance Order By x.Libelle).ToList()(1).Id
                        Else
                            trt.AccesIllegitime.IdVraisemblance = (From x In context.Vraisemblance Order By x.Libelle).ToList()(0).Id
                        End If
                    End If
                    context.SaveChanges()
                End If

                ' Same replacement rule, applied to the third sub-object.
                If trt.ModificationNonDesiree IsNot Nothing AndAlso trt.ModificationNonDesiree.IdVraisemblance = vrs.Id Then
                    If (From x In context.Vraisemblance).ToList().Count > 1 Then
                        If (From x In context.Vraisemblance Order By x.Libelle).ToList()(0).Id = vrs.Id Then
                            trt.ModificationNonDesiree.IdVraisemblance = (From x In context.Vraisemblance Order By x.Libelle).ToList()(1).Id
                        Else
                            trt.ModificationNonDesiree.IdVraisemblance = (From x In context.Vraisemblance Order By x.Libelle).ToList()(0).Id
                        End If
                    End If
                    context.SaveChanges()
                End If
            Next
            ' Removal comes last so that no Traitement still refers to this Id when the row is
            ' deleted; the row is looked up by Id rather than using the posted object.
            context.Vraisemblance.Remove(context.Vraisemblance.FirstOrDefault(Function(x) x.Id = vrs.Id))
            context.SaveChanges()
            ' Flag for the redirected Delete page, following the same pattern as Session("Ajout")
            ' in Create.
            Session("Supprime") = True
            Return RedirectToAction("Delete", "Vraisemblance")
        Catch dbErr As DbEntityValidationException
            Dim msg As String = String.Empty
            For Each validationResult In dbErr.EntityValidationErrors
                msg = msg & "Entity of type  " & validationResult.Entry.Entity.[GetType]().Name & "  in state  " & validationResult.Entry.State & " has the following validation errors:"
                For Each [error] In validationResult.ValidationErrors
                    msg = msg & "- Property:  " & [error].PropertyName & ", Error:  " & [error].ErrorMessage & " "
                Next
            Next

            log.Fatal(msg, dbErr)
            Return View()
        Catch ex As Exception
            log.Fatal("Erreur lors de la suppression d'un type de vraisemblance de réalisation d'un risque." & Environment.NewLine & "Inner exception :" & Environment.NewLine & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), ex)
            ' On a general error the deletion page is shown again with the current list, so the
            ' user can retry.
            Return View((From x In context.Vraisemblance Order By x.Libelle).ToList())
        End Try
    End Function

End Class
End Namespace
