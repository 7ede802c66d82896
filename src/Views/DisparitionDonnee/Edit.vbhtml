@ModelType DisparitionDonnee
@Code
    ViewBag.Title = "Disparition de données"
End Code
<h2>Disparition de données</h2>
@Using Html.BeginForm("Edit", "DisparitionDonnee", New With {.id = ViewContext.RouteData.Values("id")}, FormMethod.Post, New With {.enctype = "multipart/form-data"})
    @Html.Partial("_Risque", Model)
    @<p>
        <input type="submit" name="Precedent" value="Précédent" />
        <input type="submit" name="Enregistrer" value="Enregistrer (brouillon)" />
        @If Session("Utilisateur").IdRole = 1 Then
            @<input type="submit" name="ValidCtc" value="Soumettre au contact" />
        End If
        @If Session("Utilisateur").IdRole = 2 Then
            @<input type="submit" name="ValidDpo" value="Soumettre au DPO" />
        End If
        @If Session("Utilisateur").IdRole <> 1 Then
            @<input type="submit" name="toModif" value="Renvoyer en modification" />
        End If
    </p>
End Using
