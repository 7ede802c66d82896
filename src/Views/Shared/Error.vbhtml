@Code
    ViewBag.Title = "Erreur"
End Code
<h2>Une erreur est survenue lors du traitement de la demande.</h2>
