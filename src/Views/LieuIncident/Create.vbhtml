@ModelType LieuIncident
@Code
    ViewBag.Title = "Ajouter un lieu d'incident"
End Code
<h2>Ajouter un lieu d'incident</h2>
@Using Html.BeginForm("Create", "LieuIncident", FormMethod.Post)
    @Html.ValidationSummary(True)
    @<p>
        @Html.LabelFor(Function(m) m.Libelle)<br />
        @Html.TextBoxFor(Function(m) m.Libelle, New With {.size = 80})
        @Html.ValidationMessageFor(Function(m) m.Libelle)
    </p>
    @<input type="submit" value="Ajouter" />
End Using
