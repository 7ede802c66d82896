@ModelType List(Of DureeConservationDonnee)
@Code
    ViewBag.Title = "Modifier les durées de conservation des données"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupEdit", Model)
