@Code
    Dim util = TryCast(Session("Utilisateur"), Utilisateur)
End Code
<!DOCTYPE html>
<html lang="fr">
<head>
    <meta charset="utf-8" />
    <title>@ViewBag.Title - Registre RGPD</title>
    @Styles.Render("~/Content/css")
</head>
<body>
    <nav>
        <span>Registre RGPD</span>
        @If util IsNot Nothing Then
            @Html.ActionLink("Traitements", "Index", "Traitement")
            @Html.ActionLink("Nouveau traitement", "Create", "Traitement")
            @Html.ActionLink("Traitements désactivés", "IndexDesactive", "Traitement")
            @Html.ActionLink("Déclarer un incident", "Create", "Incident")
            @Html.ActionLink("Export PDF", "Index", "ExportPDF")
            If util.IdRole = 3 Then
                @Html.ActionLink("Rôles", "GererRole", "GestionRole")
            End If
            @<details>
                <summary>Listes</summary>
                <div>
                    @For Each liste In {"DonneeCaracterePersonnel", "DonneeCaractereSensible", "SupportDonnee", "PersonneConcernee", "DureeConservationDonnee", "FinaliteDonnee", "LegitimationCaracterePersonnel", "LegitimationCaractereSensible", "SourceMenace", "SourceRisque", "Gravite", "Vraisemblance", "TypeIncident", "LieuIncident", "CauseIncident"}
                        @<span>@liste :
                            @Html.ActionLink("ajouter", "Create", liste)
                            @Html.ActionLink("modifier", "Edit", liste)
                            @Html.ActionLink("supprimer", "Delete", liste)
                        </span>@<br />
                    Next
                </div>
            </details>
            @<span>@util.DisplayName</span>
            @Html.ActionLink("Déconnexion", "Disconnect", "Login")
        End If
    </nav>
    <main>
        @RenderBody()
    </main>
    @RenderSection("scripts", required:=False)
</body>
</html>
