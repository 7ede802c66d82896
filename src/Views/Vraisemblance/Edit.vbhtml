@ModelType List(Of Vraisemblance)
@Code
    ViewBag.Title = "Modifier les vraisemblances"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupEdit", Model)
