@ModelType List(Of FinaliteDonnee)
@Code
    ViewBag.Title = "Modifier les finalités de données"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupEdit", Model)
