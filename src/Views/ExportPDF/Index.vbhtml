@Code
    ViewBag.Title = "Export PDF"
    Dim services As List(Of Service) = ViewBag.Service
    Dim selection As String = ViewBag.SelectedService
    Dim choisi = If(services.FirstOrDefault(Function(s) s.Libelle = selection), services.FirstOrDefault())
End Code
<h2>Export PDF du registre</h2>
@Using Html.BeginForm("Export", "ExportPDF", FormMethod.Post)
    @<p>
        <label>@Html.CheckBox("tous") Tous les traitements (sinon seulement les traitements validés)</label>
    </p>
    @<p>
        <input type="submit" name="ExportAll" value="Exporter tous les traitements" />
    </p>
    @<p>
        <label for="ListeService">Service</label><br />
        <select id="ListeService" name="ListeService" onchange="this.form.submit()">
            @For Each s In services
                @<option value="@s.Id" selected="@(s Is choisi)">@s.Libelle</option>
            Next
        </select>
        <input type="hidden" name="idService" value="@(If(choisi IsNot Nothing, choisi.Id, 0))" />
        <input type="submit" name="ExportAllByService" value="Exporter les traitements du service" />
    </p>
    @<p>
        <label for="ListeTrt">Traitement</label><br />
        <select id="ListeTrt" name="ListeTrt">
            @For Each t As Traitement In ViewBag.TraitementServices
                @<option value="@t.Id">@t.Nom</option>
            Next
        </select>
        <input type="submit" name="ExportOneTrt" value="Exporter le traitement" />
    </p>
    @<p>
        <label for="dateDebut">Créés du</label>
        <input type="date" id="dateDebut" name="dateDebut" />
        <label for="dateFin">au</label>
        <input type="date" id="dateFin" name="dateFin" />
        <input type="submit" name="ExportBetweenDate" value="Exporter les traitements créés entre ces dates" />
    </p>
End Using
