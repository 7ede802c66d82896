@ModelType List(Of LegitimationCaracterePersonnel)
@Code
    ViewBag.Title = "Supprimer une base de légitimation des données à caractère personnel"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupDelete", Model)
