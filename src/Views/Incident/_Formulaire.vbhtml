@ModelType Incident
@Code
    ' Types cochés : ceux postés après un refus, sinon ceux de l'incident.
    Dim choisis As String() = If(Request.Form.GetValues("typeIncident"), If(Model Is Nothing, New String() {}, Model.TypeIncident_Incident.Select(Function(t) t.IdTypeIncident.ToString()).ToArray()))
    Dim autre = If(Request.Form("txtAutre"), If(Model Is Nothing, "", Model.TypeIncident_Incident.Select(Function(t) t.TxtAutre).FirstOrDefault(Function(t) t IsNot Nothing)))
    Dim dateCreation = If(Model IsNot Nothing AndAlso Model.DateCreation > Date.MinValue, Model.DateCreation, Date.Today)
    Dim dateConstat = If(Model Is Nothing OrElse Model.DateConstat = Date.MinValue, "", Model.DateConstat.ToString("yyyy-MM-dd"))
End Code
@Using Html.BeginForm(Nothing, Nothing, FormMethod.Post, New With {.enctype = "multipart/form-data"})
    @Html.ValidationSummary(True)
    @Html.HiddenFor(Function(m) m.IdAgent)
    @Html.HiddenFor(Function(m) m.IdService)
    @Html.Hidden("DateCreation", dateCreation.ToString("yyyy-MM-dd"))
    @<p>
        @Html.LabelFor(Function(m) m.Nom)<br />
        @Html.TextBoxFor(Function(m) m.Nom, New With {.size = 80})
        @Html.ValidationMessageFor(Function(m) m.Nom)
    </p>
    @<p>
        @Html.LabelFor(Function(m) m.DateConstat)<br />
        @Html.TextBox("DateConstat", dateConstat, New With {.type = "date"})
        @Html.ValidationMessageFor(Function(m) m.DateConstat)
    </p>
    @<p>
        @Html.LabelFor(Function(m) m.DateIncident)<br />
        @Html.TextBoxFor(Function(m) m.DateIncident, "{0:yyyy-MM-dd}", New With {.type = "date"})
        @Html.ValidationMessageFor(Function(m) m.DateIncident)
    </p>
    @<p>
        @Html.LabelFor(Function(m) m.Description)<br />
        @Html.TextAreaFor(Function(m) m.Description, 5, 80, Nothing)
    </p>
    @<fieldset>
        <legend>Type d'incident</legend>
        @For Each t In CType(ViewBag.TypeIncident, List(Of TypeIncident))
            @<label><input type="checkbox" name="typeIncident" value="@t.Id" @(If(choisis.Contains(t.Id.ToString()), "checked", "")) /> @t.Libelle</label>
            If t.Libelle.ToLower().Contains("autre") Then
                @Html.TextBox("txtAutre", autre, New With {.placeholder = "Précisez"})
            End If
            @<br />
        Next
    </fieldset>
    @<p>
        @Html.LabelFor(Function(m) m.IdLieuIncident)<br />
        @Html.DropDownListFor(Function(m) m.IdLieuIncident, New SelectList(CType(ViewBag.LieuIncident, List(Of LieuIncident)), "Id", "Libelle"))
    </p>
    @<p>
        @Html.LabelFor(Function(m) m.TxtDescrLieuIncident)<br />
        @Html.TextAreaFor(Function(m) m.TxtDescrLieuIncident, 3, 80, Nothing)
    </p>
    @<p>
        @Html.LabelFor(Function(m) m.IdCauseIncident)<br />
        @Html.DropDownListFor(Function(m) m.IdCauseIncident, New SelectList(CType(ViewBag.CauseIncident, List(Of CauseIncident)), "Id", "Libelle"))
    </p>
    @<fieldset>
        <legend>Notifications</legend>
        <p>
            @Html.CheckBoxFor(Function(m) m.IsInfoPersConcerne)
            @Html.LabelFor(Function(m) m.IsInfoPersConcerne)<br />
            @Html.LabelFor(Function(m) m.DateInfoPersConcerne)
            @Html.TextBoxFor(Function(m) m.DateInfoPersConcerne, "{0:yyyy-MM-dd}", New With {.type = "date"})<br />
            @Html.LabelFor(Function(m) m.TxtInfoPersConcerne)<br />
            @Html.TextAreaFor(Function(m) m.TxtInfoPersConcerne, 3, 80, Nothing)
        </p>
        <p>
            @Html.CheckBoxFor(Function(m) m.IsInfoAutorite)
            @Html.LabelFor(Function(m) m.IsInfoAutorite)<br />
            @Html.LabelFor(Function(m) m.DateInfoAutorite)
            @Html.TextBoxFor(Function(m) m.DateInfoAutorite, "{0:yyyy-MM-dd}", New With {.type = "date"})
        </p>
    </fieldset>
    @<p>
        @Html.LabelFor(Function(m) m.CommentaireDPO)<br />
        @Html.TextAreaFor(Function(m) m.CommentaireDPO, 3, 80, Nothing)
    </p>
    @<p>
        @Html.LabelFor(Function(m) m.IdFichierIncident)<br />
        @If ViewBag.CheminFichier IsNot Nothing Then
            @<span>Fichier actuel : @Html.ActionLink(CStr(ViewBag.CheminFichier.Nom), "Download", New With {.param = ViewBag.CheminFichier.Path})</span>@<br />
        End If
        <input type="file" name="file" accept=".pdf" />
    </p>
    @<input type="submit" value="Enregistrer" />
End Using
