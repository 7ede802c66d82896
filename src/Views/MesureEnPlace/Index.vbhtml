@Code
    ViewBag.Title = "Mesures en place"
End Code
<h2>@ViewBag.Title</h2>
