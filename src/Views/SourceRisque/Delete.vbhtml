@ModelType List(Of SourceRisque)
@Code
    ViewBag.Title = "Supprimer une source de risque"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupDelete", Model)
