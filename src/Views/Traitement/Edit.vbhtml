@ModelType Traitement
@Code
    ViewBag.Title = "Modifier le traitement"
End Code
<h2>Modifier le traitement : principes fondamentaux</h2>
@If Not String.IsNullOrEmpty(Session("uploadSuccess")) Then
    @<p class="succes">@Session("uploadSuccess")</p>
    Session("uploadSuccess") = Nothing
End If
@If Model Is Nothing Then
    @<p class="erreur">Le traitement n'a pas pu être ouvert ou enregistré. @ViewBag.Error</p>
    @Html.ActionLink("Retour à la liste", "Index")
Else
    @<p>Nom DPO : @ViewBag.NomDPO</p>
    @Html.Partial("_Formulaire", Model)
End If
