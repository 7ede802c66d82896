@ModelType Traitement
@Code
    ' Le formulaire de Create et d'Edit. Les deux actions POST lient les choix uniques sous des noms
    ' différents ; après "Sauvegarder" sur Create, le traitement existe : le formulaire passe à Edit.
    Dim action = ViewContext.RouteData.Values("action").ToString()
    Dim edition = action = "Edit" OrElse Model.Id > 0
    Dim idTrt = If(action = "Edit", ViewContext.RouteData.Values("id"), Model.Id)
    Dim role = DirectCast(Session("Utilisateur"), Utilisateur).IdRole
End Code

@Helper Cases(label As String, name As String, items As System.Collections.IEnumerable, choisis As IEnumerable(Of Long))
    @<fieldset>
        <legend>@label</legend>
        @For Each i In items
            @<label title="@i.Tooltip"><input type="checkbox" name="@name" value="@i.Id" checked="@choisis.Contains(CLng(i.Id))" /> @i.Libelle</label>@<br />
        Next
    </fieldset>
End Helper

@Helper Choix(label As String, name As String, items As System.Collections.IEnumerable, choisi As Long)
    @<p>
        <label for="@name">@label</label><br />
        <select id="@name" name="@name">
            @For Each i In items
                @<option value="@i.Id" title="@i.Tooltip" selected="@(CLng(i.Id) = choisi)">@i.Libelle</option>
            Next
        </select>
    </p>
End Helper

@If Request.HttpMethod = "POST" AndAlso Model.Id > 0 Then
    @<p class="succes">Traitement enregistré.</p>
End If

@Using Html.BeginForm(If(edition, "Edit", "Create"), "Traitement", If(edition, New With {.id = idTrt}, Nothing), FormMethod.Post, New With {.enctype = "multipart/form-data"})
    @<p>
        @Html.LabelFor(Function(m) m.Nom)<br />
        @Html.TextBoxFor(Function(m) m.Nom, New With {.size = 60})
    </p>
    @Cases("Données à caractère personnel", "DonneePers", ViewBag.donneePers, Model.DonneeCaracterePersonnel.Select(Function(x) x.Id).ToList())
    @Cases("Données à caractère sensible", "donneeSens", ViewBag.donneeSens, Model.DonneeCaractereSensible.Select(Function(x) x.Id).ToList())
    @Cases("Supports des données", "SupportDonnee", ViewBag.supportDonnee, Model.SupportDonnee.Select(Function(x) x.Id).ToList())
    @Choix("Personnes concernées", If(edition, "IdPersonneConcerne", "PersonneConcernee"), ViewBag.personneConcernee, Model.IdPersonneConcerne)
    @Choix("Durée de conservation des données", If(edition, "IdDureeConservationDonnee", "DureeConservationDonnee"), ViewBag.conservationDonnee, Model.IdDureeConservationDonnee)
    @Choix("Légitimation des données à caractère personnel", If(edition, "IdLegitimationPersonnel", "LegitimationCaracterePersonnel"), ViewBag.legitimationPersonnel, Model.IdLegitimationPersonnel)
    @Choix("Légitimation des données à caractère sensible", If(edition, "IdLegitimationSensible", "LegitimationCaractereSensible"), ViewBag.legitimationSensible, Model.IdLegitimationSensible)
    @Choix("Finalité des données", If(edition, "IdFinaliteDonnee", "FinaliteDonnee"), ViewBag.finaliteDonnee, Model.IdFinaliteDonnee)
    @<p>
        <label>@Html.CheckBox("DonneeAJour", Model.DonneeAJour) Les données sont tenues à jour</label>
    </p>
    @<p>
        @Html.LabelFor(Function(m) m.PrincipeProportionnalite)<br />
        @Html.TextAreaFor(Function(m) m.PrincipeProportionnalite, 4, 80, Nothing)
    </p>
    @<p>
        @Html.LabelFor(Function(m) m.GestionSousTraitance)<br />
        @Html.TextAreaFor(Function(m) m.GestionSousTraitance, 4, 80, Nothing)
    </p>
    @<p>
        @Html.LabelFor(Function(m) m.RemContact)<br />
        <textarea id="RemContact" name="RemContact" rows="3" cols="80" readonly="@(role <> 2)">@Model.RemContact</textarea>
    </p>
    @<p>
        @Html.LabelFor(Function(m) m.RemDPD)<br />
        <textarea id="RemDPD" name="RemDPD" rows="3" cols="80" readonly="@(role <> 3)">@Model.RemDPD</textarea>
    </p>
    @<fieldset>
        <legend>Documents PDF</legend>
        @For Each f In Model.Fichier
            @<a href="@Url.Action("OpenPDF", "Traitement", New With {.file = f.Path})" target="_blank">@f.Nom</a>
            @Html.ActionLink("supprimer", "DeleteDoc", "Traitement", New With {.id = f.Id, .idTrt = idTrt}, Nothing)@<br />
        Next
        <input type="file" name="file" accept=".pdf" />
        <input type="submit" name="uploadFile" value="Envoyer le fichier" />
    </fieldset>
    @<p>
        <input type="submit" name="Sauvegarder" value="Sauvegarder" />
        <input type="submit" name="MsrPrevue" value="Mesures prévues" />
        <input type="submit" name="AccIll" value="Accès illégitime" />
        <input type="submit" name="ModNonDesi" value="Modification non désirée" />
        <input type="submit" name="DispDonn" value="Disparition des données" />
    </p>
End Using
