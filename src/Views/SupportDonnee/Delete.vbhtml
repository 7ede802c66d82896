@ModelType List(Of SupportDonnee)
@Code
    ViewBag.Title = "Supprimer un support de données"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupDelete", Model)
