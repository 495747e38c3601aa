' Supplies Entity Framework with this migration's metadata: a fixed Id, no source model, and a
' target model snapshot read from the resources embedded for this class.
Imports System.CodeDom.Compiler
Imports System.Data.Entity.Migrations
Imports System.Data.Entity.Migrations.Infrastructure
Imports System.Resources

Namespace Migrations

    <GeneratedCode("EntityFramework.Migrations", "6.1.3-40302")>
    Partial Public NotInheritable Class Initial
        Inherits DbMigration
        Implements IMigrationMetadata

        ''' <summary>
        ''' Bound to the Initial type, so lookups read the resource file named after this class.
        ''' </summary>
        Private ReadOnly Resources As ResourceManager = New ResourceManager(GetType(Initial))

        Private ReadOnly Property Iid As String Implements IMigrationMetadata.Id
            Get
                ' Entity Framework orders migrations by this Id and records it once applied.
                Return "201510221611581_Initial"
            End Get
        End Property

        Private ReadOnly Property ISource As String Implements IMigrationMetadata.Source
            Get
                Return Nothing
            End Get
        End Property

        Private ReadOnly Property ITarget As String Implements IMigrationMetadata.Target
            Get
                ' GetString returns Nothing when no "Target" entry exists.
                Return Me.Resources.GetString("Target")
            End Get
        End Property
    End Class
End Namespace
