@Code
    ViewBag.Title = "Mesures prévues"
End Code
<h2>Mesures prévues</h2>
