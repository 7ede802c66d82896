@ModelType List(Of DonneeCaracterePersonnel)
@Code
    ViewBag.Title = "Modifier les données à caractère personnel"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupEdit", Model)
