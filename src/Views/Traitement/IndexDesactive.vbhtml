@ModelType IEnumerable(Of Traitement)
@Code
    ViewBag.Title = "Traitements désactivés"
End Code
<h2>Traitements désactivés</h2>
<p>@Html.ActionLink("Retour aux traitements", "Index")</p>
<table>
    <tr>
        <th>Nom</th>
        <th>Service</th>
        <th>Agent encodeur</th>
        <th>Dernière modification</th>
        <th></th>
    </tr>
    @For Each t In Model
        @<tr>
            <td>@t.Nom</td>
            <td>@t.Service.Libelle</td>
            <td>@t.AgentEncodeur</td>
            <td>@t.DateModif.ToString("dd/MM/yyyy")</td>
            <td>
                @Html.ActionLink("Détails", "Details", New With {.id = t.Id}) |
                @Html.ActionLink("Réactiver", "Active", New With {.id = t.Id})
            </td>
        </tr>
    Next
</table>
