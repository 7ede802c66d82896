@ModelType List(Of Vraisemblance)
@Code
    ViewBag.Title = "Supprimer une vraisemblance"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupDelete", Model)
