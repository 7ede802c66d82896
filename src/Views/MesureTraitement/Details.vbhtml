@ModelType MesureTraitement
@Code
    ViewBag.Title = "Mesures prévues"
    Dim util = TryCast(Session("Utilisateur"), Utilisateur)
End Code
<h2>@Session("TrtNom") : mesures prévues</h2>
<table>
    <thead><tr><th>Titre</th><th>Explication</th><th>Commentaire</th></tr></thead>
    <tbody>
        @For Each m In If(TryCast(ViewBag.MsrChoix, List(Of MesureTraitement)), New List(Of MesureTraitement))
            @<tr><td>@m.Titre</td><td>@m.Explication</td><td>@m.Commentaire</td></tr>
        Next
    </tbody>
</table>
@Using Html.BeginForm("Test", "MesureTraitement", New With {.id = ViewContext.RouteData.Values("id")}, FormMethod.Post)
    @<p>
        <input type="submit" name="PrcpFond" value="Principes fondamentaux" />
        <input type="submit" name="Msrprevue" value="Mesures prévues" />
        <input type="submit" name="AccIll" value="Accès illégitime" />
        <input type="submit" name="ModNonDesi" value="Modification non désirée" />
        <input type="submit" name="DispDonn" value="Disparition des données" />
    </p>
    @<p>
        <input type="submit" name="Precedent" value="Précédent" />
        <input type="submit" name="Suivant" value="Suivant" />
        <input type="submit" name="retourAcc" value="Retour à l'accueil" />
    </p>
    If util IsNot Nothing AndAlso util.IdRole >= 2 Then
        @<p>
            <input type="submit" name="Valide" value="Valider" />
            <input type="submit" name="Amodif" value="À modifier" />
            @If util.IdRole = 3 Then
                @<input type="submit" name="retourModif" value="Renvoyer en modification" />
            End If
        </p>
    End If
End Using
