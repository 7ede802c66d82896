@ModelType List(Of PersonneConcernee)
@Code
    ViewBag.Title = "Supprimer un type de personne concernée"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupDelete", Model)
