@Code
    ViewBag.Title = "Détail d'un type d'incident"
End Code
<h2>Détail d'un type d'incident</h2>
