@ModelType List(Of PersonneConcernee)
@Code
    ViewBag.Title = "Modifier les types de personne concernée"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupEdit", Model)
