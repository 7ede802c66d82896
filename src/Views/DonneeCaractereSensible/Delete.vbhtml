@ModelType List(Of DonneeCaractereSensible)
@Code
    ViewBag.Title = "Supprimer une donnée à caractère sensible"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupDelete", Model)
