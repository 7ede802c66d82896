@ModelType List(Of SourceRisque)
@Code
    ViewBag.Title = "Modifier les sources de risque"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupEdit", Model)
