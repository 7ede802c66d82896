@ModelType Login
@Code
    ViewBag.Title = "Connexion"
End Code
<h2>Connexion</h2>
@Using Html.BeginForm("Login", "Login", FormMethod.Post)
    @Html.ValidationSummary(True)
    @<p>
        @Html.LabelFor(Function(m) m.UserName)<br />
        @Html.TextBoxFor(Function(m) m.UserName)
        @Html.ValidationMessageFor(Function(m) m.UserName)
    </p>
    @<p>
        @Html.LabelFor(Function(m) m.Password)<br />
        @Html.PasswordFor(Function(m) m.Password)
        @Html.ValidationMessageFor(Function(m) m.Password)
    </p>
    @<p>
        Type de connexion :
        <label><input type="radio" name="ConType" value="LDAP" checked="checked" /> LDAP</label>
        <label><input type="radio" name="ConType" value="Local" /> Locale</label>
    </p>
    @<p class="erreur">@ViewBag.ErreurConnection</p>
    @<input type="submit" value="Se connecter" />
End Using
