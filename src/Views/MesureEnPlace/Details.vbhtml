@Code
    ViewBag.Title = "Détail d'une mesure en place"
End Code
<h2>@ViewBag.Title</h2>
