@ModelType IEnumerable(Of TypeIncident)
@Code
    ViewBag.Title = "Supprimer un type d'incident"
End Code
<h2>Supprimer un type d'incident</h2>
@If Session("Supprime") IsNot Nothing Then
    @<p class="succes">Le type d'incident a été supprimé.</p>
    Session.Remove("Supprime")
End If
@If Model IsNot Nothing Then
    Using Html.BeginForm("Delete", "TypeIncident", FormMethod.Post)
        @<p>
            @Html.DisplayNameFor(Function(m) m.Libelle)
            @Html.DropDownList("Id", New SelectList(Model, "Id", "Libelle"))
        </p>
        @<input type="submit" value="Supprimer" onclick="return confirm('Supprimer cet élément ?');" />
    End Using
End If
