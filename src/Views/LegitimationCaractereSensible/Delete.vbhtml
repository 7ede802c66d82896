@ModelType List(Of LegitimationCaractereSensible)
@Code
    ViewBag.Title = "Supprimer une base de légitimation des données à caractère sensible"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupDelete", Model)
