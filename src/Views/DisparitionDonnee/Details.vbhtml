@ModelType DisparitionDonnee
@Code
    ViewBag.Title = "Disparition de données"
End Code
<h2>Disparition de données</h2>
@Using Html.BeginForm("Test", "DisparitionDonnee", New With {.id = ViewContext.RouteData.Values("id")})
    @Html.Partial("_Risque", Model)
    @<p>
        <input type="submit" name="Precedent" value="Précédent" />
    </p>
End Using
