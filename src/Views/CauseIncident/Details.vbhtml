@Code
    ViewBag.Title = "Détail d'une cause d'incident"
End Code
<h2>Détail d'une cause d'incident</h2>
