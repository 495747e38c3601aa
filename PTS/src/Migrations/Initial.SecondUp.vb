' Defines the first schema step of an Entity Framework code-first migration, which creates eight
' tables when the migration is applied. The single Up method calls CreateTable once per table.
' Each call gives the columns as an anonymous type whose property names become the column names.
' Each call then chains PrimaryKey, so every table gets exactly one primary key. No call here
' declares a foreign key or an index, so the order of the CreateTable calls does not depend on the
' other tables.
Imports System.Data.Entity.Migrations

Namespace Migrations
    Partial Public Class Initial
        Inherits DbMigration

        ''' <summary>
        ''' The migrations runner calls this override when it applies the migration. Each
        ''' CreateTable call returns a builder, and the chained PrimaryKey call acts on that same
        ''' table.
        ''' </summary>
        Public Overrides Sub Up()
            ' Only Description and Colour may be left out here. Description is required and holds
            ' up to 100 characters. Colour is optional and holds at most six characters. Every Int
            ' and Boolean column is non-nullable, so each inserted row must supply values for
            ' them.
            CreateTable(
                "dbo.Activities",
                Function(c) New With {
                        .ActivityID = c.Int(nullable:=False, identity:=True),
                        .Description = c.String(nullable:=False, maxLength:=100),
                        .PrescriptionRelated = c.Boolean(nullable:=False),
                        .Colour = c.String(maxLength:=6),
                        .AmberItems = c.Int(nullable:=False),
                        .RedItems = c.Int(nullable:=False),
                        .Instant = c.Boolean(nullable:=False),
                        .CheckNoOfItems = c.Boolean(nullable:=False),
                        .ShowOnErrorRecordings = c.Boolean(nullable:=False),
                        .TargetElapsedMins = c.Int(nullable:=False)
                    }) _
                .PrimaryKey(Function(t) t.ActivityID)

            ' Unlike the Activities description, this Description column is nullable.
            CreateTable(
                "dbo.Roles",
                Function(c) New With {
                        .RoleID = c.Int(nullable:=False, identity:=True),
                        .Description = c.String(maxLength:=100),
                        .CanBeResponsiblePharmacist = c.Boolean(nullable:=False)
                    }) _
                .PrimaryKey(Function(t) t.RoleID)

            ' Each String() call without maxLength maps to nvarchar(max) on SQL Server.
            ' Prescription_PrescriptionID follows EF's Navigation_Key column naming. It is a
            ' nullable Int, so a patient row can exist without it.
            CreateTable(
                "dbo.Patients",
                Function(c) New With {
                        .PatientID = c.Int(nullable:=False, identity:=True),
                        .NationalID = c.String(),
                        .LocalID = c.String(),
                        .Title = c.String(),
                        .Forename = c.String(),
                        .FamilyName = c.String(),
                        .Gender = c.String(),
                        .Mobile = c.String(),
                        .EMail = c.String(),
                        .Prescription_PrescriptionID = c.Int()
                    }) _
                .PrimaryKey(Function(t) t.PatientID)

            ' DrugID uses the same 50-character limit as the Drugs key, so any stored drug key
            ' fits here.
            CreateTable(
                "dbo.PrescriptionDrugs",
                Function(c) New With {
                        .PrescriptionDrugID = c.Int(nullable:=False, identity:=True),
                        .PrescriptionID = c.Int(nullable:=False),
                        .DrugID = c.String(maxLength:=50),
                        .Dispensed = c.Boolean(nullable:=False)
                    }) _
                .PrimaryKey(Function(t) t.PrescriptionDrugID)

            ' DrugID is a non-identity string key, so callers must supply it, and it cannot be
            ' null because it is the primary key. Cost is decimal(18,2), which allows at most 16
            ' digits before the point; for example, 12.5 is stored as 12.50.
            CreateTable(
                "dbo.Drugs",
                Function(c) New With {
                        .DrugID = c.String(nullable:=False, maxLength:=50),
                        .Description = c.String(maxLength:=150),
                        .Cost = c.Decimal(nullable:=False, precision:=18, scale:=2)
                    }) _
                .PrimaryKey(Function(t) t.DrugID)

            ' DrugDispensed_DrugID and DrugPrescribed_DrugID are nullable and match the
            ' 50-character Drugs key. The four message-status Int columns are non-nullable, so
            ' each note row must carry a status for each of them.
            CreateTable(
                "dbo.PrescriptionNotes",
                Function(c) New With {
                        .PrescriptionNoteID = c.Int(nullable:=False, identity:=True),
                        .PrescriptionID = c.Int(nullable:=False),
                        .NoteID = c.Int(nullable:=False),
                        .PTSUserID = c.String(maxLength:=128),
                        .DateRecorded = c.DateTime(nullable:=False),
                        .Text = c.String(),
                        .DisplayOnLabel = c.Boolean(nullable:=False),
                        .DisplayOnTicket = c.Boolean(nullable:=False),
                        .FlagPatient = c.Boolean(nullable:=False),
                        .DisplayExternally = c.Boolean(nullable:=False),
                        .Icon = c.String(maxLength:=30),
                        .IconColour = c.String(maxLength:=6),
                        .PatientTextMessageStatus = c.Int(nullable:=False),
                        .PatientEMailMessageStatus = c.Int(nullable:=False),
                        .WardTextMessageStatus = c.Int(nullable:=False),
                        .WardEMailMessageStatus = c.Int(nullable:=False),
                        .DrugDispensed_DrugID = c.String(maxLength:=50),
                        .DrugPrescribed_DrugID = c.String(maxLength:=50)
                    }) _
                .PrimaryKey(Function(t) t.PrescriptionNoteID)

            ' ErrorActivity_ActivityID is a nullable Int, the same type as Activities.ActivityID,
            ' so a note may have no related activity.
            CreateTable(
                "dbo.Notes",
                Function(c) New With {
                        .NoteID = c.Int(nullable:=False, identity:=True),
                        .Text = c.String(nullable:=False),
                        .AbbreviatedText = c.String(maxLength:=50),
                        .NoteType = c.Int(nullable:=False),
                        .PromptForDateTime = c.Boolean(nullable:=False),
                        .StartFreeText = c.Boolean(nullable:=False),
                        .DisplayOnLabel = c.Boolean(nullable:=False),
                        .DisplayOnTicket = c.Boolean(nullable:=False),
                        .FlagPatient = c.Boolean(nullable:=False),
                        .DisplayExternally = c.Boolean(nullable:=False),
                        .Icon = c.String(maxLength:=30),
                        .IconColour = c.String(maxLength:=6),
                        .SendPatientTextMessage = c.Boolean(nullable:=False),
                        .SendPatientEMailMessage = c.Boolean(nullable:=False),
                        .SendWardTextMessage = c.Boolean(nullable:=False),
                        .SendWardEMailMessage = c.Boolean(nullable:=False),
                        .SuspendDuration = c.Int(nullable:=False),
                        .ErrorActivity_ActivityID = c.Int()
                    }) _
                .PrimaryKey(Function(t) t.NoteID)

            ' CollectionTime is stored as an unbounded string rather than a date or time type.
            ' Ward_WardID is nullable.
            CreateTable(
                "dbo.WardGroups",
                Function(c) New With {
                        .WardGroupID = c.Int(nullable:=False, identity:=True),
                        .Description = c.String(nullable:=False),
                        .UsedForCollection = c.Boolean(nullable:=False),
                        .CollectionTime = c.String(),
                        .Ward_WardID = c.Int()
                    }) _
                .PrimaryKey(Function(t) t.WardGroupID)
        End Sub
    End Class
End Namespace
