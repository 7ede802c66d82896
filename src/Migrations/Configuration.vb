Imports System.Data.Entity
Imports System.Data.Entity.Migrations

Namespace Migrations
Friend NotInheritable Class Configuration
    Inherits DbMigrationsConfiguration(Of RGPD_MVC.RegistreTraitementContext)

    Public Sub New()
        AutomaticMigrationsEnabled = False
    End Sub

    Protected Overrides Sub Seed(ByVal context As RGPD_MVC.RegistreTraitementContext)
        '  This method is called when the application is started 
        '  to ensure the database is created and seeded with initial data.
    End Sub
End Class
End Namespace
