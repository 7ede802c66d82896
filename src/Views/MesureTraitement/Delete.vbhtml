@Code
    ViewBag.Title = "Supprimer une mesure"
End Code
<h2>Supprimer une mesure</h2>
