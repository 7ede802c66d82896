@Code
    ViewBag.Title = "Gestion des rôles"
End Code
<h2>Gestion des rôles</h2>
@Using Html.BeginForm("AttribuerRole", "GestionRole", FormMethod.Post)
    @<p>
        <label for="Service">Service</label><br />
        <select id="Service" name="Service" onchange="this.form.submit()">
            @For Each s As Service In ViewBag.Service
                @<option value="@s.Id" selected="@(s.Id = ViewBag.CurrServ)">@s.Libelle</option>
            Next
        </select>
    </p>
    @<p>
        <label for="usr">Utilisateur</label><br />
        <select id="usr" name="usr" onchange="this.form.action='@Url.Action("WhatCall", "GestionRole")'; this.form.submit()">
            @For Each u As Utilisateur In ViewBag.Utilisateur
                @<option value="@u.Id" selected="@(u.Id = ViewBag.CurrUsr)">@u.DisplayName</option>
            Next
        </select>
    </p>
    @<p>
        <label for="Role">Rôle</label><br />
        <select id="Role" name="Role">
            @For Each r As Role In ViewBag.Role
                @<option value="@r.Id" selected="@(r.Id = ViewBag.CurrUsrRole)">@r.Libelle</option>
            Next
        </select>
    </p>
    @<input type="submit" name="Attribuer" value="Attribuer" />
End Using
