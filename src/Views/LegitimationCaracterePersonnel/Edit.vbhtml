@ModelType List(Of LegitimationCaracterePersonnel)
@Code
    ViewBag.Title = "Modifier les bases de légitimation des données à caractère personnel"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupEdit", Model)
