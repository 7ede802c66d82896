@ModelType List(Of LegitimationCaractereSensible)
@Code
    ViewBag.Title = "Modifier les bases de légitimation des données à caractère sensible"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupEdit", Model)
