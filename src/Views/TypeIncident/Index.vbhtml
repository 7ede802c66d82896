@Code
    ViewBag.Title = "Types d'incident"
End Code
<h2>Types d'incident</h2>
