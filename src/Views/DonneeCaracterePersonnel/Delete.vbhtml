@ModelType List(Of DonneeCaracterePersonnel)
@Code
    ViewBag.Title = "Supprimer une donnée à caractère personnel"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupDelete", Model)
