@ModelType DisparitionDonnee
@Code
    ViewBag.Title = "Disparition de données"
End Code
<h2>Disparition de données</h2>
@Using Html.BeginForm("Create", "DisparitionDonnee", New With {.id = ViewContext.RouteData.Values("id")}, FormMethod.Post, New With {.enctype = "multipart/form-data"})
    @Html.Partial("_Risque", Model)
    @<p>
        <input type="submit" name="Precedent" value="Précédent" />
        <input type="submit" name="Enregistrer" value="Enregistrer (brouillon)" />
        <input type="submit" name="ValidCtc" value="Soumettre au contact" />
    </p>
End Using
