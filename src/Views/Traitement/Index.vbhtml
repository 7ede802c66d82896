@ModelType List(Of Traitement)
@Code
    ViewBag.Title = "Traitements"
    Dim util = DirectCast(Session("Utilisateur"), Utilisateur)
    Dim etat = If(Request.Form("TriEtat"), "Tout voir")
    Dim service = If(Request.Form("TriService"), "-1")
End Code
<h2>Registre des traitements</h2>
<p>
    @Html.ActionLink("Nouveau traitement", "Create") |
    @Html.ActionLink("Traitements désactivés", "IndexDesactive")
</p>

@Using Html.BeginForm("Index", "Traitement", FormMethod.Post)
    @<p>
        <label for="TriEtat">État</label>
        <select id="TriEtat" name="TriEtat">
            @For Each e In {"Tout voir", "Traitement à modifier", "Traitement à contrôler", "En attente DPO", "Traitement valide"}
                @<option selected="@(e = etat)">@e</option>
            Next
        </select>
        <label for="TriService">Service</label>
        <select id="TriService" name="TriService">
            @For Each s As Service In ViewBag.Service
                @<option value="@s.Id" selected="@(s.Id.ToString() = service)">@s.Libelle</option>
            Next
        </select>
        <input type="submit" value="Filtrer" />
    </p>
End Using

<table>
    <tr>
        <th>Nom</th>
        <th>Service</th>
        <th>Agent encodeur</th>
        <th>Date de création</th>
        <th>Dernière modification</th>
        <th>État</th>
        <th></th>
    </tr>
    @If Model IsNot Nothing Then
        For Each t In Model
            @<tr>
                <td>@t.Nom</td>
                <td>@t.Service.Libelle</td>
                <td>@t.AgentEncodeur</td>
                <td>@t.DateCrea.ToString("dd/MM/yyyy")</td>
                <td>@t.DateModif.ToString("dd/MM/yyyy")</td>
                <td>@String.Join(", ", {If(t.ToModify, "À modifier", ""), If(t.ToControlContact, "À contrôler", ""), If(t.ToControlDPD, "En attente DPO", ""), If(t.IsValid, "Valide", "")}.Where(Function(x) x <> ""))</td>
                <td>
                    @Html.ActionLink("Détails", "Details", New With {.id = t.Id}) |
                    @Html.ActionLink("Modifier", "Edit", New With {.id = t.Id}) |
                    @Html.ActionLink("Désactiver", "Desactive", New With {.id = t.Id})
                </td>
            </tr>
        Next
    End If
</table>

<h2>Incidents</h2>
@If ViewBag.Incident IsNot Nothing Then
    @<table>
        <tr><th>N°</th><th>Date de création</th><th>Intitulé</th><th></th></tr>
        @For Each i As Incident In ViewBag.Incident
            @<tr>
                <td>@i.Id</td>
                <td>@i.DateCreation.ToString("dd/MM/yyyy")</td>
                <td>@i.Nom</td>
                <td>
                    @Html.ActionLink("Détails", "Details", "Incident", New With {.id = i.Id}, Nothing) |
                    @Html.ActionLink("Modifier", "Edit", "Incident", New With {.id = i.Id}, Nothing)
                </td>
            </tr>
        Next
    </table>
Else
    @<p>Aucun incident.</p>
End If

@If util.IdRole = 3 Then
    @<h3>Incidents par service</h3>
    @<p>
        <label for="serviceIncident">Service</label>
        <select id="serviceIncident">
            @For Each s As Service In ViewBag.Service
                @<option value="@s.Id">@s.Libelle</option>
            Next
        </select>
    </p>
    @<table>
        <thead><tr><th>N°</th><th>Date de création</th><th>Intitulé</th><th>Agent encodeur</th><th>Service</th><th></th></tr></thead>
        <tbody id="incidentsService"></tbody>
    </table>
    @<script>
        // Incident/Index renvoie une chaîne JSON qui contient le tableau : d'où le second JSON.parse.
        document.getElementById("serviceIncident").onchange = function () {
            fetch("@Url.Action("Index", "Incident")?idService=" + this.value).then(function (r) { return r.json(); }).then(function (data) {
                var corps = document.getElementById("incidentsService");
                corps.innerHTML = "";
                JSON.parse(data).forEach(function (i) {
                    var tr = corps.insertRow();
                    [i.Id, i.DateCrea, i.NomIncident, i.AgentEncodeur, i.Service].forEach(function (v) { tr.insertCell().textContent = v; });
                    tr.insertCell().innerHTML = '<a href="@Url.Action("Details", "Incident")/' + i.Id + '">Détails</a> | <a href="@Url.Action("Edit", "Incident")/' + i.Id + '">Modifier</a>';
                });
            });
        };
    </script>
End If
