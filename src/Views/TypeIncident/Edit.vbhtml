@ModelType IEnumerable(Of TypeIncident)
@Code
    ViewBag.Title = "Modifier les types d'incident"
End Code
<h2>Modifier les types d'incident</h2>
@If Model IsNot Nothing Then
    Using Html.BeginForm("Edit", "TypeIncident", FormMethod.Post)
        @<table>
            <tr><th>@Html.DisplayNameFor(Function(m) m.Libelle)</th></tr>
            @For Each elt In Model
                @<tr><td><input type="hidden" name="id" value="@elt.Id" /><input type="text" name="Libelle" value="@elt.Libelle" size="80" /></td></tr>
            Next
        </table>
        @<input type="submit" value="Enregistrer" />
    End Using
End If
