@ModelType MesureTraitement
@Code
    ViewBag.Title = "Mesures prévues"
    Dim saved = TryCast(ViewBag.MsrChoix, List(Of MesureTraitement))
End Code
<h2>@Session("TrtNom") : mesures prévues</h2>
<p class="erreur">@ViewBag.Alert</p>
@* Once saved (Sauvegarder), the measures are posted to Edit as existing rows, so they are not added twice. *@
@Using Html.BeginForm(If(saved Is Nothing, "Create", "Edit"), "MesureTraitement", New With {.id = ViewContext.RouteData.Values("id")}, FormMethod.Post, New With {.enctype = "multipart/form-data"})
    @<p>
        Mesure :
        <select id="choixMesure">
            @For Each m As Mesure In If(ViewBag.Mesure, New List(Of Mesure))
                @<option title="@m.Tooltip" data-titre="@m.Titre" data-description="@m.Description">@m.Type : @m.Titre</option>
            Next
        </select>
        <button type="button" onclick="ajouterMesure()">Ajouter</button>
    </p>
    @<table>
        <thead><tr><th>Titre</th><th>Explication</th><th>Commentaire</th><th></th></tr></thead>
        <tbody id="mesures">
            @For Each m In If(saved, New List(Of MesureTraitement))
                @<tr>
                    <td><input type="hidden" name="oldId" value="@m.Id" /><input name="oldTitreMsr" value="@m.Titre" /></td>
                    <td><textarea name="oldDescrMesure">@m.Explication</textarea></td>
                    <td><textarea name="oldCommMsr">@m.Commentaire</textarea></td>
                    <td><button type="button" onclick="this.parentNode.parentNode.remove()">Retirer</button></td>
                </tr>
            Next
        </tbody>
    </table>
    @<h3>Fichiers</h3>
    @<ul>
        @For Each f As Fichier In If(ViewBag.ListeFichier, New List(Of Fichier))
            @<li>@Html.ActionLink(f.Nom, "OpenPDF", New With {.file = f.Path}, New With {.target = "_blank"}) @Html.ActionLink("Supprimer", "DeleteDoc", New With {.id = f.Id, .idTrt = f.IdTraitement})</li>
        Next
    </ul>
    @<p>
        <input type="file" name="file" accept=".pdf" />
        <input type="submit" name="uploadFile" value="Ajouter le fichier" />
    </p>
    @<p>
        <input type="submit" name="PrcpFond" value="Principes fondamentaux" />
        <input type="submit" name="AccIll" value="Accès illégitime" />
        <input type="submit" name="ModNonDesi" value="Modification non désirée" />
        <input type="submit" name="DispDonn" value="Disparition des données" />
    </p>
    @<p>
        <input type="submit" name="Precedent" value="Précédent" />
        <input type="submit" name="Sauvegarder" value="Sauvegarder" />
        <input type="submit" name="Suivant" value="Suivant" />
    </p>
End Using
<script>
    function ajouterMesure() {
        var choix = document.getElementById("choixMesure").selectedOptions[0];
        if (!choix) return;
        var ligne = document.getElementById("mesures").insertRow(-1);
        ligne.innerHTML = '<td><input name="titreMsr" /></td><td><textarea name="descrMesure"></textarea></td>'
            + '<td><textarea name="commMsr"></textarea></td><td><button type="button" onclick="this.parentNode.parentNode.remove()">Retirer</button></td>';
        ligne.cells[0].firstChild.value = choix.getAttribute("data-titre");
        ligne.cells[1].firstChild.value = choix.getAttribute("data-description");
    }
</script>
