@ModelType Object
@Code
    ' Formulaire d'un risque (AccesIllegitime, ModificationNonDesiree, DisparitionDonnee) ; en lecture seule sur Details.
    Dim lecture = ViewContext.RouteData.Values("action").ToString() = "Details"
    Dim util = TryCast(Session("Utilisateur"), Utilisateur)
    Dim menaces As New List(Of Long), risques As New List(Of Long), mesures As New List(Of Long)
    Dim gravite As Long = 0, vraisemblance As Long = 0
    Dim nom = Session("TrtNom")
    If Model IsNot Nothing Then
        nom = CType(Model.Traitement, IEnumerable(Of Traitement)).Select(Function(t) t.Nom).FirstOrDefault()
        For Each x In Model.SourceMenace : menaces.Add(x.Id) : Next
        For Each x In Model.SourceRisque : risques.Add(x.Id) : Next
        For Each x In Model.MesureTraitement : mesures.Add(x.Id) : Next
        gravite = Model.IdGravite
        vraisemblance = Model.IdVraisemblance
    End If
    Dim inactif = If(lecture, "disabled", Nothing)
    Dim attrs = If(lecture, New With {.disabled = "disabled"}, Nothing)
End Code
<p>Traitement : @nom</p>
<p>
    <input type="submit" name="PrcpFond" value="Principes fondamentaux" />
    <input type="submit" name="MsrPrevue" value="Mesures prévues" />
    <input type="submit" name="AccIll" value="Accès illégitime" />
    <input type="submit" name="ModNonDesi" value="Modification non désirée" />
    <input type="submit" name="DispDonn" value="Disparition de données" />
</p>
<fieldset>
    <legend>Sources de menace</legend>
    @For Each s As SourceMenace In ViewBag.SourceMenace
        @<label title="@s.Tooltip"><input type="checkbox" name="srcMenace" value="@s.Id" checked="@(If(menaces.Contains(s.Id), "checked", Nothing))" disabled="@inactif" /> @s.Libelle</label>@<br />
    Next
</fieldset>
<fieldset>
    <legend>Sources de risque</legend>
    @For Each s As SourceRisque In ViewBag.SourceRisque
        @<label title="@s.Tooltip"><input type="checkbox" name="srcRisque" value="@s.Id" checked="@(If(risques.Contains(s.Id), "checked", Nothing))" disabled="@inactif" /> @s.Libelle</label>@<br />
    Next
</fieldset>
<fieldset>
    <legend>Mesures prévues contre ce risque</legend>
    @For Each m As MesureTraitement In ViewBag.MesureTraitement
        @<label title="@m.Explication"><input type="checkbox" name="msrRisque" value="@m.Id" checked="@(If(mesures.Contains(m.Id), "checked", Nothing))" disabled="@inactif" /> @m.Titre</label>@<br />
    Next
</fieldset>
<p>
    <label for="idGravite">Gravité :</label>
    @Html.DropDownList("idGravite", New SelectList(ViewBag.Gravite, "Id", "Libelle", gravite), attrs)
    <label for="idVraisemblance">Vraisemblance :</label>
    @Html.DropDownList("idVraisemblance", New SelectList(ViewBag.Vraisemblance, "Id", "Libelle", vraisemblance), attrs)
</p>
<fieldset>
    <legend>Documents (PDF)</legend>
    @For Each f As Fichier In ViewBag.ListeFichier
        @Html.ActionLink(f.Nom, "OpenPDF", New With {.file = f.Path}, New With {.target = "_blank"})
        If Not lecture Then
            @: (@Html.ActionLink("supprimer", "DeleteDoc", New With {.id = f.Id, .idTrt = f.IdTraitement}, New With {.onclick = "return confirm('Supprimer ce document ?');"}))
        End If
        @<br />
    Next
    @If Not lecture Then
        @<input type="file" name="file" accept=".pdf" />
        @<input type="submit" name="uploadFile" value="Ajouter le document" />
        @<span>@Session("uploadSuccess")</span>
        Session("uploadSuccess") = Nothing
    End If
</fieldset>
@If lecture AndAlso util IsNot Nothing Then
    @<p>
        <input type="submit" name="retourAcc" value="Retour à l'accueil" />
        @If util.IdRole = 2 OrElse util.IdRole = 3 Then
            @<input type="submit" name="Amodif" value="À modifier" />
            @<input type="submit" name="Valide" value="Valider" />
        End If
        @If util.IdRole = 3 Then
            @<input type="submit" name="retourModif" value="Renvoyer en modification" />
        End If
    </p>
End If
