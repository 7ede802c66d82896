@Code
    ViewBag.Title = "Causes d'incident"
End Code
<h2>Causes d'incident</h2>
