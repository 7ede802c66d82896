@Code
    ViewBag.Title = "Lieux d'incident"
End Code
<h2>Lieux d'incident</h2>
