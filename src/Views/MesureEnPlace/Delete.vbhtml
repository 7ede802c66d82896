@Code
    ViewBag.Title = "Supprimer une mesure en place"
End Code
<h2>@ViewBag.Title</h2>
