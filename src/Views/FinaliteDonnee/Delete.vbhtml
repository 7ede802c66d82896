@ModelType List(Of FinaliteDonnee)
@Code
    ViewBag.Title = "Supprimer une finalité de données"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupDelete", Model)
