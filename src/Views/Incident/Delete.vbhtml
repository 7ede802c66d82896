@Code
    ViewBag.Title = "Supprimer un incident"
End Code
<h2>Supprimer un incident</h2>
