@ModelType Traitement
@Code
    ViewBag.Title = "Détails du traitement"
    Dim role = DirectCast(Session("Utilisateur"), Utilisateur).IdRole
End Code

@Helper Liste(label As String, items As System.Collections.IEnumerable, choisis As IEnumerable(Of Long), Optional type As String = "checkbox")
    @<fieldset>
        <legend>@label</legend>
        @For Each i In items
            @<label title="@i.Tooltip"><input type="@type" disabled="disabled" checked="@choisis.Contains(CLng(i.Id))" /> @i.Libelle</label>@<br />
        Next
    </fieldset>
End Helper

<h2>Détails du traitement : principes fondamentaux</h2>
@If Model Is Nothing Then
    @<p class="erreur">Traitement introuvable.</p>
    @Html.ActionLink("Retour à la liste", "Index")
Else
    @<dl>
        <dt>@Html.DisplayNameFor(Function(m) m.Nom)</dt><dd>@Model.Nom</dd>
        <dt>Service</dt><dd>@Model.Service.Libelle</dd>
        <dt>@Html.DisplayNameFor(Function(m) m.AgentEncodeur)</dt><dd>@Model.AgentEncodeur</dd>
        <dt>@Html.DisplayNameFor(Function(m) m.AgentContact)</dt><dd>@Model.AgentContact</dd>
        <dt>Nom DPO</dt><dd>@ViewBag.NomDPO</dd>
        <dt>@Html.DisplayNameFor(Function(m) m.DateCrea)</dt><dd>@Model.DateCrea.ToString("dd/MM/yyyy")</dd>
        <dt>Dernière modification</dt><dd>@Model.DateModif.ToString("dd/MM/yyyy")</dd>
    </dl>
    @Liste("Données à caractère personnel", ViewBag.donneePers, Model.DonneeCaracterePersonnel.Select(Function(x) x.Id).ToList())
    @Liste("Données à caractère sensible", ViewBag.donneeSens, Model.DonneeCaractereSensible.Select(Function(x) x.Id).ToList())
    @Liste("Supports des données", ViewBag.supportDonnee, Model.SupportDonnee.Select(Function(x) x.Id).ToList())
    @Liste("Personnes concernées", ViewBag.personneConcernee, {Model.IdPersonneConcerne}, "radio")
    @Liste("Durée de conservation des données", ViewBag.conservationDonnee, {Model.IdDureeConservationDonnee}, "radio")
    @Liste("Légitimation des données à caractère personnel", ViewBag.legitimationPersonnel, {Model.IdLegitimationPersonnel}, "radio")
    @Liste("Légitimation des données à caractère sensible", ViewBag.legitimationSensible, {Model.IdLegitimationSensible}, "radio")
    @Liste("Finalité des données", ViewBag.finaliteDonnee, {Model.IdFinaliteDonnee}, "radio")
    @<p><input type="checkbox" disabled="disabled" checked="@Model.DonneeAJour" /> Les données sont tenues à jour</p>
    @<p><strong>@Html.DisplayNameFor(Function(m) m.PrincipeProportionnalite)</strong><br />@Model.PrincipeProportionnalite</p>
    @<p><strong>@Html.DisplayNameFor(Function(m) m.GestionSousTraitance)</strong><br />@Model.GestionSousTraitance</p>
    @<p>
        Documents PDF :
        @For Each f In Model.Fichier
            @<a href="@Url.Action("OpenPDF", "Traitement", New With {.file = f.Path})" target="_blank">@f.Nom</a>@<span> </span>
        Next
    </p>
    Using Html.BeginForm("Test", "Traitement", New With {.id = Model.Id}, FormMethod.Post)
        @<p>
            @Html.LabelFor(Function(m) m.RemContact)<br />
            <textarea id="RemContact" name="RemContact" rows="3" cols="80" readonly="@(role <> 2)">@Model.RemContact</textarea>
        </p>
        @<p>
            @Html.LabelFor(Function(m) m.RemDPD)<br />
            <textarea id="RemDPD" name="RemDPD" rows="3" cols="80" readonly="@(role <> 3)">@Model.RemDPD</textarea>
        </p>
        @<p>
            <input type="submit" name="PrcpFond" value="Principes fondamentaux" />
            <input type="submit" name="Msrprevue" value="Mesures prévues" />
            <input type="submit" name="AccIll" value="Accès illégitime" />
            <input type="submit" name="ModNonDesi" value="Modification non désirée" />
            <input type="submit" name="DispDonn" value="Disparition des données" />
            <input type="submit" name="Suivant" value="Suivant" />
        </p>
        @<p>
            <input type="submit" name="retourAcc" value="Retour à l'accueil" />
            @If role = 2 OrElse (role = 3 AndAlso Not Model.IsValid) Then
                @<input type="submit" name="Valide" value="Valider" />
                @<input type="submit" name="Amodif" value="À modifier" />
            End If
            @If role = 3 AndAlso Model.IsValid Then
                @<input type="submit" name="retourModif" value="Renvoyer en modification" />
            End If
        </p>
    End Using
End If
