@ModelType SupportDonnee
@Code
    ViewBag.Title = "Ajouter un support de données"
End Code
<h2>@ViewBag.Title</h2>
@Html.Partial("_LookupAjout")
@Using Html.BeginForm("Create", "SupportDonnee", FormMethod.Post)
    @Html.AntiForgeryToken()
    @<p>
        @Html.LabelFor(Function(m) m.Libelle)<br />
        @Html.TextBoxFor(Function(m) m.Libelle)
        @Html.ValidationMessageFor(Function(m) m.Libelle)
    </p>
    @<p>
        @Html.LabelFor(Function(m) m.Tooltip)<br />
        @Html.EditorFor(Function(m) m.Tooltip)
    </p>
    @<input type="submit" value="Ajouter" />
End Using
