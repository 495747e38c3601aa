' Configures Entity Framework migrations for ApplicationDbContext so schema changes are applied
' only through explicit migrations.
Imports System.Data.Entity
Imports System.Data.Entity.Migrations

Namespace Migrations
    Friend NotInheritable Class Configuration
        Inherits DbMigrationsConfiguration(Of ApplicationDbContext)

        Public Sub New()
            AutomaticMigrationsEnabled = False
        End Sub

        ''' <summary>
        ''' Entity Framework calls this after updating the database; it is empty, so no seed data is
        ''' added.
        ''' </summary>
        Protected Overrides Sub Seed(ByVal context As ApplicationDbContext)
        End Sub

    End Class
End Namespace
