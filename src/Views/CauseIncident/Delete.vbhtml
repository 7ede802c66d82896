@ModelType IEnumerable(Of CauseIncident)
@Code
    ViewBag.Title = "Supprimer une cause d'incident"
End Code
<h2>Supprimer une cause d'incident</h2>
@If Session("Supprime") IsNot Nothing Then
    @<p class="succes">La cause d'incident a été supprimée.</p>
    Session.Remove("Supprime")
End If
@If Model IsNot Nothing Then
    Using Html.BeginForm("Delete", "CauseIncident", FormMethod.Post)
        @<p>
            @Html.DisplayNameFor(Function(m) m.Libelle)
            @Html.DropDownList("Id", New SelectList(Model, "Id", "Libelle"))
        </p>
        @<input type="submit" value="Supprimer" onclick="return confirm('Supprimer cet élément ?');" />
    End Using
End If
