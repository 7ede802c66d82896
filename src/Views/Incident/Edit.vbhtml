@ModelType Incident
@Code
    ViewBag.Title = "Modifier un incident"
End Code
<h2>Modifier un incident</h2>
@Html.Partial("_Formulaire", Model)
