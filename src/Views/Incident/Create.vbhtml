@ModelType Incident
@Code
    ViewBag.Title = "Déclarer un incident"
End Code
<h2>Déclarer un incident</h2>
@Html.Partial("_Formulaire", Model)
