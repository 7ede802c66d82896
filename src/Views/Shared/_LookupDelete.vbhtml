@* A lookup list, one form per entry posting its Id (and Libelle, only logged); the deletion just made is shown once. *@
@ModelType IEnumerable(Of Object)
@Code
    Dim jeton = Html.AntiForgeryToken() ' one anti-forgery token, hence one cookie, for all the forms of the page
End Code
@If Session("Supprime") IsNot Nothing Then
    @<p class="succes">L'entrée a été supprimée.</p>
    Session.Remove("Supprime")
End If
@If Model Is Nothing Then
    @<p class="erreur">L'entrée n'a pas pu être supprimée.</p>
Else
    @<table>
        <tr><th>Nom</th><th>Description</th><th></th></tr>
        @For Each item In Model
            @<tr>
                <td>@item.Libelle</td>
                <td>@item.Tooltip</td>
                <td>
                    @Using Html.BeginForm()
                        @jeton
                        @<input type="hidden" name="Id" value="@item.Id" />
                        @<input type="hidden" name="Libelle" value="@item.Libelle" />
                        @<input type="submit" value="Supprimer" onclick="return confirm('Supprimer cette entrée ?');" />
                    End Using
                </td>
            </tr>
        Next
    </table>
End If
