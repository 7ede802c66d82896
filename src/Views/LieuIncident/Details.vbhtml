@Code
    ViewBag.Title = "Détail d'un lieu d'incident"
End Code
<h2>Détail d'un lieu d'incident</h2>
