@ModelType Incident
@Code
    ViewBag.Title = "Détail de l'incident"
End Code
<h2>Détail de l'incident</h2>
<table>
    <tr><th>@Html.DisplayNameFor(Function(m) m.Nom)</th><td>@Model.Nom</td></tr>
    <tr><th>@Html.DisplayNameFor(Function(m) m.DateCreation)</th><td>@Model.DateCreation.ToString("dd/MM/yyyy")</td></tr>
    <tr><th>@Html.DisplayNameFor(Function(m) m.DateConstat)</th><td>@Model.DateConstat.ToString("dd/MM/yyyy")</td></tr>
    <tr><th>@Html.DisplayNameFor(Function(m) m.DateIncident)</th><td>@(Model.DateIncident?.ToString("dd/MM/yyyy"))</td></tr>
    <tr><th>@Html.DisplayNameFor(Function(m) m.Description)</th><td>@Model.Description</td></tr>
    <tr><th>Type d'incident</th><td>
        @For Each t In Model.TypeIncident_Incident
            @<span>@t.TypeIncident.Libelle @(If(String.IsNullOrEmpty(t.TxtAutre), "", ": " & t.TxtAutre))</span>@<br />
        Next
    </td></tr>
    <tr><th>@Html.DisplayNameFor(Function(m) m.IdLieuIncident)</th><td>@Model.LieuIncident.Libelle</td></tr>
    <tr><th>@Html.DisplayNameFor(Function(m) m.TxtDescrLieuIncident)</th><td>@Model.TxtDescrLieuIncident</td></tr>
    <tr><th>@Html.DisplayNameFor(Function(m) m.IdCauseIncident)</th><td>@Model.CauseIncident.Libelle</td></tr>
    <tr><th>@Html.DisplayNameFor(Function(m) m.IsInfoPersConcerne)</th><td>@(If(Model.IsInfoPersConcerne, "Oui", "Non")) @(Model.DateInfoPersConcerne?.ToString("dd/MM/yyyy"))<br />@Model.TxtInfoPersConcerne</td></tr>
    <tr><th>@Html.DisplayNameFor(Function(m) m.IsInfoAutorite)</th><td>@(If(Model.IsInfoAutorite, "Oui", "Non")) @(Model.DateInfoAutorite?.ToString("dd/MM/yyyy"))</td></tr>
    <tr><th>@Html.DisplayNameFor(Function(m) m.CommentaireDPO)</th><td>@Model.CommentaireDPO</td></tr>
    <tr><th>@Html.DisplayNameFor(Function(m) m.IdFichierIncident)</th><td>
        @If ViewBag.CheminFichier IsNot Nothing Then
            @Html.ActionLink(CStr(ViewBag.CheminFichier.Nom), "Download", New With {.param = ViewBag.CheminFichier.Path})
        End If
    </td></tr>
</table>
<p>
    @Html.ActionLink("Modifier", "Edit", New With {.id = Model.Id})
    @Html.ActionLink("Retour aux traitements", "Index", "Traitement")
</p>
