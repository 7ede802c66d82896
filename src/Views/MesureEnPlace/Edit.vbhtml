@Code
    ViewBag.Title = "Modifier une mesure en place"
End Code
<h2>@ViewBag.Title</h2>
