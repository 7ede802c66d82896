@ModelType TypeIncident
@Code
    ViewBag.Title = "Ajouter un type d'incident"
End Code
<h2>Ajouter un type d'incident</h2>
@Using Html.BeginForm("Create", "TypeIncident", FormMethod.Post)
    @Html.ValidationSummary(True)
    @<p>
        @Html.LabelFor(Function(m) m.Libelle)<br />
        @Html.TextBoxFor(Function(m) m.Libelle, New With {.size = 80})
        @Html.ValidationMessageFor(Function(m) m.Libelle)
    </p>
    @<input type="submit" value="Ajouter" />
End Using
