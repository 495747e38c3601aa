Imports System.Data.Entity.Migrations

Namespace Migrations
    Partial Public NotInheritable Class Initial
        Inherits DbMigration

    End Class
End Namespace
