@ModelType List(Of DureeConservationDonnee)
@Code
    ViewBag.Title = "Supprimer une durée de conservation des données"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupDelete", Model)
