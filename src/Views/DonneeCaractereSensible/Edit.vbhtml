@ModelType List(Of DonneeCaractereSensible)
@Code
    ViewBag.Title = "Modifier les données à caractère sensible"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupEdit", Model)
