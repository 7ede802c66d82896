@ModelType List(Of SupportDonnee)
@Code
    ViewBag.Title = "Modifier les supports de données"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupEdit", Model)
