@Code
    ViewBag.Title = "Ajouter une mesure en place"
End Code
<h2>@ViewBag.Title</h2>
