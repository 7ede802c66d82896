@ModelType List(Of Gravite)
@Code
    ViewBag.Title = "Supprimer une gravité"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupDelete", Model)
