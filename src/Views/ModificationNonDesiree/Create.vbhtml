@ModelType ModificationNonDesiree
@Code
    ViewBag.Title = "Modification non désirée des données"
End Code
<h2>Modification non désirée des données</h2>
@Using Html.BeginForm(If(Model Is Nothing, "Create", "Edit"), "ModificationNonDesiree", New With {.id = ViewContext.RouteData.Values("id")}, FormMethod.Post, New With {.enctype = "multipart/form-data"})
    @Html.Partial("_Risque", Model)
    @<p>
        <input type="submit" name="Precedent" value="Précédent" />
        <input type="submit" name="Sauvegarder" value="Sauvegarder" />
        <input type="submit" name="Suivant" value="Suivant" />
    </p>
End Using
