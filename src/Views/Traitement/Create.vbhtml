@ModelType Traitement
@Code
    ViewBag.Title = "Nouveau traitement"
End Code
<h2>Nouveau traitement : principes fondamentaux</h2>
@If Model Is Nothing Then
    @<p class="erreur">Le traitement n'a pas pu être enregistré. @ViewBag.Error</p>
    @Html.ActionLink("Retour à la liste", "Index")
Else
    @Html.Partial("_Formulaire", Model)
End If
