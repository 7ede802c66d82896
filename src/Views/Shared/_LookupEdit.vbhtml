@* The whole list of a lookup at once: each row posts id, Libelle and Tooltip, in this order. *@
@ModelType IEnumerable(Of Object)
@If Model Is Nothing Then
    @<p class="erreur">La liste n'a pas pu être enregistrée.</p>
Else
    Using Html.BeginForm()
        @Html.AntiForgeryToken()
        @<table>
            <tr><th>Nom</th><th>Description (optionnel)</th></tr>
            @For Each item In Model
                @<tr>
                    <td><input type="hidden" name="id" value="@item.Id" /><input type="text" name="Libelle" value="@item.Libelle" size="50" /></td>
                    <td><textarea name="Tooltip" rows="2" cols="50">@item.Tooltip</textarea></td>
                </tr>
            Next
        </table>
        @<p><input type="submit" value="Enregistrer" /></p>
    End Using
End If
