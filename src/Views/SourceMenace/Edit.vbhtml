@ModelType List(Of SourceMenace)
@Code
    ViewBag.Title = "Modifier les sources de menace"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupEdit", Model)
