Imports System.Data.Entity.Migrations
Namespace Migrations

    Public Partial Class gvj
        Inherits DbMigration

        ''' <summary>
        ''' Up and Down are both empty, so this migration makes no schema change either way.
        ''' </summary>
        Public Overrides Sub Up()
        End Sub

        Public Overrides Sub Down()
        End Sub
    End Class

End Namespace
