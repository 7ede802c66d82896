''' <summary>The DPO's role page: choosing a service, a user of it, and the role to give.</summary>
Public Class GestionRoleTests

    Private Shared Sub AssertSelected(page As String, ParamArray options As String())
        For Each o In options
            Assert.Matches("<option value=""\d+"" selected=""selected"">" & o & "</option>", page)
        Next
    End Sub

    <Fact>
    Public Sub GivenRoleIsSavedAndGivesItsRightsAtNextSignIn()
        ' A user of its own, so that no other test sees its role change.
        Sql("INSERT INTO rgpd_registre.Utilisateur (DisplayName, LogonName, LocalPwd, IdService, IdRole) VALUES ('Test Role', 'test.role', 'role1', 3, 1)")
        Try
            Dim id = Sql("SELECT Id FROM rgpd_registre.Utilisateur WHERE LogonName = 'test.role'")
            Dim rolesLink = "href=""/GestionRole/GererRole"""
            Assert.DoesNotContain(rolesLink, Text(GetPage(LogIn("test.role", "role1"), "/ExportPDF/Index")))
            Dim page = Text(Post(LogIn("claire.petit", "dpo"), "/GestionRole/AttribuerRole", {"Service", "3", "usr", id, "Role", "3", "Attribuer", "Attribuer"}))
            AssertSelected(page, "Direction", "Test Role", "dpd")
            Assert.Equal("3", Sql($"SELECT IdRole FROM rgpd_registre.Utilisateur WHERE Id = {id}"))
            Assert.Contains(rolesLink, Text(GetPage(LogIn("test.role", "role1"), "/ExportPDF/Index")))
        Finally
            Sql("DELETE FROM rgpd_registre.Utilisateur WHERE LogonName = 'test.role'")
        End Try
    End Sub

    <Fact>
    Public Sub BrowsingShowsEachUsersRoleAndChangesNothing()
        Dim roles = "SELECT GROUP_CONCAT(IdRole ORDER BY Id) FROM rgpd_registre.Utilisateur"
        Dim before = Sql(roles)
        Dim dpo = LogIn("claire.petit", "dpo")
        AssertSelected(Text(GetPage(dpo, "/GestionRole/GererRole")), "Direction", "Claire Petit", "dpd")
        ' Another service, without Attribuer: its first user and their role, whatever role was picked.
        AssertSelected(Text(Post(dpo, "/GestionRole/AttribuerRole", {"Service", "2", "usr", "5", "Role", "3"})), "Ressources humaines", "Paul Durand", "agent")
        AssertSelected(Text(Post(dpo, "/GestionRole/WhatCall", {"usr", "4"})), "Ressources humaines", "Sophie Bernard", "contact")
        Assert.Equal(before, Sql(roles))
    End Sub

    <Fact>
    Public Sub AServiceWithNoUserIsShownAndCanBeLeft()
        ' Sorting first, the new service is the one the page opens on.
        Sql("INSERT INTO rgpd_registre.Service (Libelle) VALUES ('Achats')")
        Try
            Dim id = Sql("SELECT Id FROM rgpd_registre.Service WHERE Libelle = 'Achats'")
            Dim roles = "SELECT GROUP_CONCAT(IdRole ORDER BY Id) FROM rgpd_registre.Utilisateur"
            Dim before = Sql(roles)
            Dim dpo = LogIn("claire.petit", "dpo")
            AssertSelected(Text(GetPage(dpo, "/GestionRole/GererRole")), "Achats")
            ' With no user to post, picking another service or Attribuer.
            AssertSelected(Text(Post(dpo, "/GestionRole/AttribuerRole", {"Service", "3", "Role", "1"})), "Direction", "Claire Petit", "dpd")
            AssertSelected(Text(Post(dpo, "/GestionRole/AttribuerRole", {"Service", id, "usr", "5", "Role", "1"})), "Achats")
            AssertSelected(Text(Post(dpo, "/GestionRole/AttribuerRole", {"Service", id, "Role", "1", "Attribuer", "Attribuer"})), "Achats")
            Assert.Equal(before, Sql(roles))
        Finally
            Sql("DELETE FROM rgpd_registre.Service WHERE Libelle = 'Achats'")
        End Try
    End Sub
End Class
