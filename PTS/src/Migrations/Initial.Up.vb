' Builds the whole initial database schema as one Entity Framework code-first migration. Up
' declares every table with its primary key, foreign keys and indexes, each chained onto the
' builder that CreateTable returns. The AspNet-prefixed tables hold user accounts, role
' assignments, claims and external logins. The remaining tables model dispensaries, wards, bags,
' printers, prescriptions, the events and notes recorded against prescriptions, drugs, and
' configuration such as prescription types, activities and note templates. Several many-to-many
' links are stored in join tables whose primary key is the pair of foreign keys.
Imports System.Data.Entity.Migrations

Namespace Migrations
    Public NotInheritable Partial Class Initial
        Inherits DbMigration
    
        ''' <summary>
        ''' The migration framework calls this method when applying the migration; it only declares
        ''' operations, so nothing touches the database until the framework runs them. Column
        ''' builders default to nullable, so any column without nullable := false accepts NULL, and
        ''' a string column without maxLength has unbounded length. A foreign key declared without
        ''' cascadeDelete makes deleting the referenced row fail while any row still points at it.
        ''' </summary>
        Public Overrides Sub Up()
            ' Role keys are strings of up to 128 characters, matching the 128-character RoleId
            ' column that references them. Name is required, and the unique RoleNameIndex makes
            ' inserting a second role with an existing Name fail.
            CreateTable(
                "dbo.AspNetRoles",
                Function(c) New With
                    {
                        .Id = c.String(nullable := false, maxLength := 128),
                        .Name = c.String(nullable := false, maxLength := 256)
                    }) _
                .PrimaryKey(Function(t) t.Id) _
                .Index(Function(t) t.Name, unique := True, name := "RoleNameIndex")
            
            ' Join table between users and roles, so a user may hold many roles but each role only
            ' once: inserting the pair ("u1", "r1") twice is rejected by the composite key. Both
            ' foreign keys cascade, so deleting either a user or a role removes its assignments
            ' here. The key leads with UserId, so the separate RoleId index serves lookups by role
            ' alone.
            CreateTable(
                "dbo.AspNetUserRoles",
                Function(c) New With
                    {
                        .UserId = c.String(nullable := false, maxLength := 128),
                        .RoleId = c.String(nullable := false, maxLength := 128)
                    }) _
                .PrimaryKey(Function(t) New With { t.UserId, t.RoleId }) _
                .ForeignKey("dbo.AspNetRoles", Function(t) t.RoleId, cascadeDelete := True) _
                .ForeignKey("dbo.AspNetUsers", Function(t) t.UserId, cascadeDelete := True) _
                .Index(Function(t) t.UserId) _
                .Index(Function(t) t.RoleId)
            
            ' Besides the account columns, each user row carries optional book-in defaults
            ' (printer, prescription type, ward, dispensary), a separate dispensary link, and a
            ' link to the integer-keyed Roles table, which exists alongside the AspNetUserRoles
            ' assignments. All six of these foreign keys are nullable and none cascades, so
            ' deleting a referenced printer, ward, dispensary, type or role fails while any user
            ' still points at it. Dispensaries is referenced through two distinct columns, so one
            ' user can name two different dispensaries. UserName is required and unique through
            ' UserNameIndex, at up to 256 characters.
            CreateTable(
                "dbo.AspNetUsers",
                Function(c) New With
                    {
                        .Id = c.String(nullable := false, maxLength := 128),
                        .Name = c.String(maxLength := 150),
                        .Active = c.Boolean(nullable := false),
                        .ProfRegNo = c.String(maxLength := 100),
                        .CanMoveToDischarge = c.Boolean(nullable := false),
                        .Email = c.String(maxLength := 256),
                        .EmailConfirmed = c.Boolean(nullable := false),
                        .PasswordHash = c.String(),
                        .SecurityStamp = c.String(),
                        .PhoneNumber = c.String(),
                        .PhoneNumberConfirmed = c.Boolean(nullable := false),
                        .TwoFactorEnabled = c.Boolean(nullable := false),
                        .LockoutEndDateUtc = c.DateTime(),
                        .LockoutEnabled = c.Boolean(nullable := false),
                        .AccessFailedCount = c.Int(nullable := false),
                        .UserName = c.String(nullable := false, maxLength := 256),
                        .Dispensary_DispensaryID = c.Int(),
                        .DefaultBookinPrinter_PrinterID = c.Int(),
                        .DefaultBookinType_PrescriptionTypeID = c.Int(),
                        .DefaultBookinWard_WardID = c.Int(),
                        .DefaultDispensary_DispensaryID = c.Int(),
                        .Role_RoleID = c.Int()
                    }) _
                .PrimaryKey(Function(t) t.Id) _
                .ForeignKey("dbo.Dispensaries", Function(t) t.Dispensary_DispensaryID) _
                .ForeignKey("dbo.Printers", Function(t) t.DefaultBookinPrinter_PrinterID) _
                .ForeignKey("dbo.PrescriptionTypes", Function(t) t.DefaultBookinType_PrescriptionTypeID) _
                .ForeignKey("dbo.Wards", Function(t) t.DefaultBookinWard_WardID) _
                .ForeignKey("dbo.Dispensaries", Function(t) t.DefaultDispensary_DispensaryID) _
                .ForeignKey("dbo.Roles", Function(t) t.Role_RoleID) _
                .Index(Function(t) t.UserName, unique := True, name := "UserNameIndex") _
                .Index(Function(t) t.Dispensary_DispensaryID) _
                .Index(Function(t) t.DefaultBookinPrinter_PrinterID) _
                .Index(Function(t) t.DefaultBookinType_PrescriptionTypeID) _
                .Index(Function(t) t.DefaultBookinWard_WardID) _
                .Index(Function(t) t.DefaultDispensary_DispensaryID) _
                .Index(Function(t) t.Role_RoleID)
            
            ' Claims get a database-generated integer key and nothing here makes type and value
            ' unique, so a user may hold any number of claims, including repeated pairs. Deleting
            ' a user cascades to its claims.
            CreateTable(
                "dbo.AspNetUserClaims",
                Function(c) New With
                    {
                        .Id = c.Int(nullable := false, identity := True),
                        .UserId = c.String(nullable := false, maxLength := 128),
                        .ClaimType = c.String(),
                        .ClaimValue = c.String()
                    }) _
                .PrimaryKey(Function(t) t.Id) _
                .ForeignKey("dbo.AspNetUsers", Function(t) t.UserId, cascadeDelete := True) _
                .Index(Function(t) t.UserId)
            
            ' Printers are referenced by users' default book-in printer, by prescriptions and by
            ' DispensaryPrinters. Only the last link cascades, so a printer still named by a user
            ' or a prescription cannot be deleted, while its dispensary pairings would be removed
            ' along with it.
            CreateTable(
                "dbo.Printers",
                Function(c) New With
                    {
                        .PrinterID = c.Int(nullable := false, identity := True),
                        .Description = c.String(maxLength := 100),
                        .Path = c.String(maxLength := 200)
                    }) _
                .PrimaryKey(Function(t) t.PrinterID)
            
            ' The ticket-numbering and waiting-time settings are all required, so an insert must
            ' supply every integer and flag. PTSUser_Id links back to AspNetUsers, whose rows
            ' reference Dispensaries twice, so users and dispensaries reference each other in both
            ' directions. None of those links cascades, so removing either a user or a dispensary
            ' first needs the other side's references cleared or repointed. PTSUser_Id is 128
            ' characters to match the user key, and the optional DischargeLounge_WardID links to
            ' Wards without cascade.
            CreateTable(
                "dbo.Dispensaries",
                Function(c) New With
                    {
                        .DispensaryID = c.Int(nullable := false, identity := True),
                        .Description = c.String(nullable := false),
                        .TicketNumberFormat = c.String(maxLength := 50),
                        .TicketNumberResetDuration = c.Int(nullable := false),
                        .TicketNumberStart = c.Int(nullable := false),
                        .TicketNumbersSpanTypes = c.Boolean(nullable := false),
                        .ShowAverageWaitMessageOnTicket = c.Boolean(nullable := false),
                        .MinimumWait = c.Int(nullable := false),
                        .AvgWaitLastHourOnly = c.Boolean(nullable := false),
                        .ShowAverageWaitingTime = c.Boolean(nullable := false),
                        .ShowResponsiblePharmacist = c.Boolean(nullable := false),
                        .HighlightSuspendedPrescriptions = c.Boolean(nullable := false),
                        .ReadLastReadyRepititions = c.Int(nullable := false),
                        .DischargeLounge_WardID = c.Int(),
                        .PTSUser_Id = c.String(maxLength := 128)
                    }) _
                .PrimaryKey(Function(t) t.DispensaryID) _
                .ForeignKey("dbo.Wards", Function(t) t.DischargeLounge_WardID) _
                .ForeignKey("dbo.AspNetUsers", Function(t) t.PTSUser_Id) _
                .Index(Function(t) t.DischargeLounge_WardID) _
                .Index(Function(t) t.PTSUser_Id)
            
            ' Wards is referenced by users, dispensaries, prescriptions, ward groups and BagWards.
            ' Prescriptions and BagWards cascade from it, so deleting a ward deletes its
            ' prescriptions and bag pairings. That delete is refused while any user book-in
            ' default, dispensary discharge lounge or ward group still names the ward.
            CreateTable(
                "dbo.Wards",
                Function(c) New With
                    {
                        .WardID = c.Int(nullable := false, identity := True),
                        .Description = c.String(nullable := false, maxLength := 100),
                        .IsOpen = c.Boolean(nullable := false),
                        .Mobile = c.String(),
                        .EMail = c.String()
                    }) _
                .PrimaryKey(Function(t) t.WardID)
            
            ' Bags reach wards through BagWards, which cascades from both sides, and are
            ' referenced by the optional Prescriptions.Bag_BagID, which does not cascade. A bag
            ' still assigned to any prescription therefore cannot be deleted.
            CreateTable(
                "dbo.Bags",
                Function(c) New With
                    {
                        .BagID = c.Int(nullable := false, identity := True),
                        .Description = c.String(maxLength := 100)
                    }) _
                .PrimaryKey(Function(t) t.BagID)
            
            ' Each prescription requires exactly one dispensary and one ward, and may optionally
            ' name a bag, a printer and a drug. Requested, Bagged and both target times are
            ' required, while Started, Completed, Collected, Delivered and Cancelled stay NULL
            ' until set, so an insert must supply all four required times. Deleting the dispensary
            ' or ward cascades into this table and on into Events, PrescriptionDrugs and
            ' PrescriptionNotes. Patients rows point here without cascade, though, so one patient
            ' row on the prescription makes that whole delete fail.
            CreateTable(
                "dbo.Prescriptions",
                Function(c) New With
                    {
                        .PrescriptionID = c.Int(nullable := false, identity := True),
                        .TicketNumber = c.Int(),
                        .Requested = c.DateTime(nullable := false),
                        .Started = c.DateTime(),
                        .Completed = c.DateTime(),
                        .Collected = c.DateTime(),
                        .Delivered = c.DateTime(),
                        .Cancelled = c.DateTime(),
                        .Bagged = c.DateTime(nullable := false),
                        .TargetCompletionTime = c.DateTime(nullable := false),
                        .TargetDeliveryTime = c.DateTime(nullable := false),
                        .Bag_BagID = c.Int(),
                        .Dispensary_DispensaryID = c.Int(nullable := false),
                        .Drug_DrugID = c.String(maxLength := 50),
                        .Printer_PrinterID = c.Int(),
                        .Ward_WardID = c.Int(nullable := false)
                    }) _
                .PrimaryKey(Function(t) t.PrescriptionID) _
                .ForeignKey("dbo.Bags", Function(t) t.Bag_BagID) _
                .ForeignKey("dbo.Dispensaries", Function(t) t.Dispensary_DispensaryID, cascadeDelete := True) _
                .ForeignKey("dbo.Drugs", Function(t) t.Drug_DrugID) _
                .ForeignKey("dbo.Printers", Function(t) t.Printer_PrinterID) _
                .ForeignKey("dbo.Wards", Function(t) t.Ward_WardID, cascadeDelete := True) _
                .Index(Function(t) t.Bag_BagID) _
                .Index(Function(t) t.Dispensary_DispensaryID) _
                .Index(Function(t) t.Drug_DrugID) _
                .Index(Function(t) t.Printer_PrinterID) _
                .Index(Function(t) t.Ward_WardID)
            
            ' An event ties one activity to one prescription over a required Started and Ended
            ' span, with an optional recording user. Deleting the activity or the prescription
            ' removes its events. Deleting a user is refused while events still name them, because
            ' PTSUserID has no cascade; setting it to NULL first lets the delete go through.
            CreateTable(
                "dbo.Events",
                Function(c) New With
                    {
                        .EventID = c.Int(nullable := false, identity := True),
                        .IsWaiting = c.Boolean(nullable := false),
                        .Started = c.DateTime(nullable := false),
                        .Ended = c.DateTime(nullable := false),
                        .ActivityID = c.Int(nullable := false),
                        .PrescriptionID = c.Int(nullable := false),
                        .PTSUserID = c.String(maxLength := 128)
                    }) _
                .PrimaryKey(Function(t) t.EventID) _
                .ForeignKey("dbo.Activities", Function(t) t.ActivityID, cascadeDelete := True) _
                .ForeignKey("dbo.Prescriptions", Function(t) t.PrescriptionID, cascadeDelete := True) _
                .ForeignKey("dbo.AspNetUsers", Function(t) t.PTSUserID) _
                .Index(Function(t) t.ActivityID) _
                .Index(Function(t) t.PrescriptionID) _
                .Index(Function(t) t.PTSUserID)
            
            ' Activities are referenced by events, by RoleActivities and by the optional error
            ' activity on Notes. Only the first two cascade, so an activity still named as a
            ' note's error activity cannot be deleted. Colour holds at most six characters, and
            ' every numeric threshold and flag is required.
            CreateTable(
                "dbo.Activities",
                Function(c) New With
                    {
                        .ActivityID = c.Int(nullable := false, identity := True),
                        .Description = c.String(nullable := false, maxLength := 100),
                        .PrescriptionRelated = c.Boolean(nullable := false),
                        .Colour = c.String(maxLength := 6),
                        .AmberItems = c.Int(nullable := false),
                        .RedItems = c.Int(nullable := false),
                        .Instant = c.Boolean(nullable := false),
                        .CheckNoOfItems = c.Boolean(nullable := false),
                        .ShowOnErrorRecordings = c.Boolean(nullable := false),
                        .TargetElapsedMins = c.Int(nullable := false)
                    }) _
                .PrimaryKey(Function(t) t.ActivityID)
            
            ' This integer-keyed table is separate from the string-keyed AspNetRoles. Users point
            ' at it through Role_RoleID, and it links to activities through RoleActivities.
            ' Deleting a role removes its activity links but is refused while any user still has
            ' it as Role_RoleID.
            CreateTable(
                "dbo.Roles",
                Function(c) New With
                    {
                        .RoleID = c.Int(nullable := false, identity := True),
                        .Description = c.String(maxLength := 100),
                        .CanBeResponsiblePharmacist = c.Boolean(nullable := false)
                    }) _
                .PrimaryKey(Function(t) t.RoleID)
            
            ' The identifier and contact fields are optional unbounded strings with no unique
            ' index, so the same NationalID can appear on many rows. The nullable
            ' Prescription_PrescriptionID puts the link on the patient side: each patient row
            ' names at most one prescription, while one prescription may have several patient
            ' rows. The link has no cascade, so a prescription cannot be deleted while a patient
            ' row still points at it.
            CreateTable(
                "dbo.Patients",
                Function(c) New With
                    {
                        .PatientID = c.Int(nullable := false, identity := True),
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
                .PrimaryKey(Function(t) t.PatientID) _
                .ForeignKey("dbo.Prescriptions", Function(t) t.Prescription_PrescriptionID) _
                .Index(Function(t) t.Prescription_PrescriptionID)
            
            ' Each row pairs one prescription with an optional drug and a required Dispensed flag.
            ' With an identity key, the same drug can appear more than once on one prescription.
            ' Rows go with their prescription on delete, but a drug still used here cannot be
            ' deleted because DrugID has no cascade.
            CreateTable(
                "dbo.PrescriptionDrugs",
                Function(c) New With
                    {
                        .PrescriptionDrugID = c.Int(nullable := false, identity := True),
                        .PrescriptionID = c.Int(nullable := false),
                        .DrugID = c.String(maxLength := 50),
                        .Dispensed = c.Boolean(nullable := false)
                    }) _
                .PrimaryKey(Function(t) t.PrescriptionDrugID) _
                .ForeignKey("dbo.Drugs", Function(t) t.DrugID) _
                .ForeignKey("dbo.Prescriptions", Function(t) t.PrescriptionID, cascadeDelete := True) _
                .Index(Function(t) t.PrescriptionID) _
                .Index(Function(t) t.DrugID)
            
            ' Drugs are keyed by a caller-supplied string of up to 50 characters rather than an
            ' identity. Every column referencing it is also 50 characters: in Prescriptions, in
            ' PrescriptionDrugs and both drug columns of PrescriptionNotes. Cost is decimal with
            ' precision 18 and scale 2, so it holds two digits after the point and up to 16 before
            ' it. For example, 12.5 is held as 12.50, and a value needing a third decimal place
            ' cannot be held exactly.
            CreateTable(
                "dbo.Drugs",
                Function(c) New With
                    {
                        .DrugID = c.String(nullable := false, maxLength := 50),
                        .Description = c.String(maxLength := 150),
                        .Cost = c.Decimal(nullable := False, precision := 18, scale := 2)
                    }) _
                .PrimaryKey(Function(t) t.DrugID)
            
            ' A note recorded on a prescription references a required Notes row and prescription,
            ' an optional user, and optional dispensed and prescribed drugs through two separate
            ' foreign keys to Drugs. The text, display flags and icon columns repeat those on
            ' Notes but are stored per row, so editing a Notes row leaves notes already recorded
            ' unchanged. The four message-status integers are required. Deleting the prescription
            ' or the Notes row removes these rows, while deleting a referenced user or drug is
            ' refused.
            CreateTable(
                "dbo.PrescriptionNotes",
                Function(c) New With
                    {
                        .PrescriptionNoteID = c.Int(nullable := false, identity := True),
                        .PrescriptionID = c.Int(nullable := false),
                        .NoteID = c.Int(nullable := false),
                        .PTSUserID = c.String(maxLength := 128),
                        .DateRecorded = c.DateTime(nullable := false),
                        .Text = c.String(),
                        .DisplayOnLabel = c.Boolean(nullable := false),
                        .DisplayOnTicket = c.Boolean(nullable := false),
                        .FlagPatient = c.Boolean(nullable := false),
                        .DisplayExternally = c.Boolean(nullable := false),
                        .Icon = c.String(maxLength := 30),
                        .IconColour = c.String(maxLength := 6),
                        .PatientTextMessageStatus = c.Int(nullable := false),
                        .PatientEMailMessageStatus = c.Int(nullable := false),
                        .WardTextMessageStatus = c.Int(nullable := false),
                        .WardEMailMessageStatus = c.Int(nullable := false),
                        .DrugDispensed_DrugID = c.String(maxLength := 50),
                        .DrugPrescribed_DrugID = c.String(maxLength := 50)
                    }) _
                .PrimaryKey(Function(t) t.PrescriptionNoteID) _
                .ForeignKey("dbo.Drugs", Function(t) t.DrugDispensed_DrugID) _
                .ForeignKey("dbo.Drugs", Function(t) t.DrugPrescribed_DrugID) _
                .ForeignKey("dbo.Notes", Function(t) t.NoteID, cascadeDelete := True) _
                .ForeignKey("dbo.Prescriptions", Function(t) t.PrescriptionID, cascadeDelete := True) _
                .ForeignKey("dbo.AspNetUsers", Function(t) t.PTSUserID) _
                .Index(Function(t) t.PrescriptionID) _
                .Index(Function(t) t.NoteID) _
                .Index(Function(t) t.PTSUserID) _
                .Index(Function(t) t.DrugDispensed_DrugID) _
                .Index(Function(t) t.DrugPrescribed_DrugID)
            
            ' Each row defines text, flags and a required SuspendDuration integer; the optional
            ' ErrorActivity_ActivityID links to an activity without cascade. Deleting a note
            ' cascades to both PrescriptionNotes and PrescriptionTypeNotes, so removing one Notes
            ' row also removes every recorded use of it and every prescription type link to it.
            CreateTable(
                "dbo.Notes",
                Function(c) New With
                    {
                        .NoteID = c.Int(nullable := false, identity := True),
                        .Text = c.String(nullable := false),
                        .AbbreviatedText = c.String(maxLength := 50),
                        .NoteType = c.Int(nullable := false),
                        .PromptForDateTime = c.Boolean(nullable := false),
                        .StartFreeText = c.Boolean(nullable := false),
                        .DisplayOnLabel = c.Boolean(nullable := false),
                        .DisplayOnTicket = c.Boolean(nullable := false),
                        .FlagPatient = c.Boolean(nullable := false),
                        .DisplayExternally = c.Boolean(nullable := false),
                        .Icon = c.String(maxLength := 30),
                        .IconColour = c.String(maxLength := 6),
                        .SendPatientTextMessage = c.Boolean(nullable := false),
                        .SendPatientEMailMessage = c.Boolean(nullable := false),
                        .SendWardTextMessage = c.Boolean(nullable := false),
                        .SendWardEMailMessage = c.Boolean(nullable := false),
                        .SuspendDuration = c.Int(nullable := false),
                        .ErrorActivity_ActivityID = c.Int()
                    }) _
                .PrimaryKey(Function(t) t.NoteID) _
                .ForeignKey("dbo.Activities", Function(t) t.ErrorActivity_ActivityID) _
                .Index(Function(t) t.ErrorActivity_ActivityID)
            
            ' Ward_WardID is a single nullable column on the group itself, so each group names at
            ' most one ward, while a ward may be named by many groups. CollectionTime is free
            ' text, so nothing here checks its format.
            CreateTable(
                "dbo.WardGroups",
                Function(c) New With
                    {
                        .WardGroupID = c.Int(nullable := false, identity := True),
                        .Description = c.String(nullable := false),
                        .UsedForCollection = c.Boolean(nullable := false),
                        .CollectionTime = c.String(),
                        .Ward_WardID = c.Int()
                    }) _
                .PrimaryKey(Function(t) t.WardGroupID) _
                .ForeignKey("dbo.Wards", Function(t) t.Ward_WardID) _
                .Index(Function(t) t.Ward_WardID)
            
            ' Every column except the key is required, so an insert must supply all descriptions,
            ' target minutes, flags and integer settings; Abbreviation fits ten characters. Types
            ' link to dispensaries, notes and order-type mappings through cascading tables. A type
            ' still set as any user's default book-in type cannot be deleted.
            CreateTable(
                "dbo.PrescriptionTypes",
                Function(c) New With
                    {
                        .PrescriptionTypeID = c.Int(nullable := false, identity := True),
                        .Description = c.String(nullable := false, maxLength := 100),
                        .Abbreviation = c.String(nullable := false, maxLength := 10),
                        .ItemsDescription = c.String(nullable := false, maxLength := 50),
                        .TargetCompletionMins = c.Int(nullable := false),
                        .TargetDeliveryMins = c.Int(nullable := false),
                        .PrintLabel = c.Boolean(nullable := false),
                        .PrintTicket = c.Boolean(nullable := false),
                        .CollectWhenCompleted = c.Boolean(nullable := false),
                        .DeliverWhenCollected = c.Boolean(nullable := false),
                        .NoOfPatientsForBookingIn = c.Int(nullable := false),
                        .ShownExternally = c.Boolean(nullable := false),
                        .EnforceNHSNumber = c.Boolean(nullable := false),
                        .SignOnDelivery = c.Boolean(nullable := false),
                        .AmberMethod = c.Int(nullable := false),
                        .AmberNumber = c.Int(nullable := false),
                        .Active = c.Boolean(nullable := false),
                        .ReprintOnQtyDispenseChange = c.Boolean(nullable := false),
                        .ReprintStyle = c.Int(nullable := false)
                    }) _
                .PrimaryKey(Function(t) t.PrescriptionTypeID)
            
            ' OrderType and SubType are optional unbounded strings with no unique index, so the
            ' same pair may be stored twice. A mapping reaches prescription types only through the
            ' EPrescribeOrderTypeMappingPrescriptionTypes join table.
            CreateTable(
                "dbo.EPrescribeOrderTypeMappings",
                Function(c) New With
                    {
                        .EPrescribeOrderTypeMappingID = c.Int(nullable := false, identity := True),
                        .OrderType = c.String(),
                        .SubType = c.String()
                    }) _
                .PrimaryKey(Function(t) t.EPrescribeOrderTypeMappingID)
            
            ' Unlike the pair-keyed join tables, this link has its own identity key plus a
            ' required SendTrigger integer, so the same note may be attached to one prescription
            ' type more than once. Both foreign keys cascade.
            CreateTable(
                "dbo.PrescriptionTypeNotes",
                Function(c) New With
                    {
                        .PrescriptionTypeNoteID = c.Int(nullable := false, identity := True),
                        .PrescriptionTypeID = c.Int(nullable := false),
                        .NoteID = c.Int(nullable := false),
                        .SendTrigger = c.Int(nullable := false)
                    }) _
                .PrimaryKey(Function(t) t.PrescriptionTypeNoteID) _
                .ForeignKey("dbo.Notes", Function(t) t.NoteID, cascadeDelete := True) _
                .ForeignKey("dbo.PrescriptionTypes", Function(t) t.PrescriptionTypeID, cascadeDelete := True) _
                .Index(Function(t) t.PrescriptionTypeID) _
                .Index(Function(t) t.NoteID)
            
            ' Logins are keyed by LoginProvider, ProviderKey and UserId together, so the same
            ' provider key may be recorded for different users, while an exact repeat of all three
            ' is rejected. Deleting a user cascades to its logins.
            CreateTable(
                "dbo.AspNetUserLogins",
                Function(c) New With
                    {
                        .LoginProvider = c.String(nullable := false, maxLength := 128),
                        .ProviderKey = c.String(nullable := false, maxLength := 128),
                        .UserId = c.String(nullable := false, maxLength := 128)
                    }) _
                .PrimaryKey(Function(t) New With { t.LoginProvider, t.ProviderKey, t.UserId }) _
                .ForeignKey("dbo.AspNetUsers", Function(t) t.UserId, cascadeDelete := True) _
                .Index(Function(t) t.UserId)
            
            ' Each signature must belong to a user, because PTSUserID is required, and it is
            ' removed with that user. SignatureText is required and unbounded.
            CreateTable(
                "dbo.Signatures",
                Function(c) New With
                    {
                        .SignatureID = c.Int(nullable := false, identity := True),
                        .SignatureText = c.String(nullable := false),
                        .SignatureType = c.Int(nullable := false),
                        .PTSUserID = c.String(nullable := false, maxLength := 128)
                    }) _
                .PrimaryKey(Function(t) t.SignatureID) _
                .ForeignKey("dbo.AspNetUsers", Function(t) t.PTSUserID, cascadeDelete := True) _
                .Index(Function(t) t.PTSUserID)
            
            ' Many-to-many join between bags and wards, keyed by the pair so each combination
            ' exists once. For example, (1, 3) may be inserted only once, and deleting bag 1 or
            ' ward 3 removes it.
            CreateTable(
                "dbo.BagWards",
                Function(c) New With
                    {
                        .Bag_BagID = c.Int(nullable := false),
                        .Ward_WardID = c.Int(nullable := false)
                    }) _
                .PrimaryKey(Function(t) New With { t.Bag_BagID, t.Ward_WardID }) _
                .ForeignKey("dbo.Bags", Function(t) t.Bag_BagID, cascadeDelete := True) _
                .ForeignKey("dbo.Wards", Function(t) t.Ward_WardID, cascadeDelete := True) _
                .Index(Function(t) t.Bag_BagID) _
                .Index(Function(t) t.Ward_WardID)
            
            ' Join between the integer-keyed Roles and Activities, with the same pair key and
            ' cascades on both sides, so deleting either end drops its links.
            CreateTable(
                "dbo.RoleActivities",
                Function(c) New With
                    {
                        .Role_RoleID = c.Int(nullable := false),
                        .Activity_ActivityID = c.Int(nullable := false)
                    }) _
                .PrimaryKey(Function(t) New With { t.Role_RoleID, t.Activity_ActivityID }) _
                .ForeignKey("dbo.Roles", Function(t) t.Role_RoleID, cascadeDelete := True) _
                .ForeignKey("dbo.Activities", Function(t) t.Activity_ActivityID, cascadeDelete := True) _
                .Index(Function(t) t.Role_RoleID) _
                .Index(Function(t) t.Activity_ActivityID)
            
            ' Join between prescription types and dispensaries. A type linked to two dispensaries
            ' has two rows here, and deleting the type or one dispensary removes only the rows
            ' that name it.
            CreateTable(
                "dbo.PrescriptionTypeDispensaries",
                Function(c) New With
                    {
                        .PrescriptionType_PrescriptionTypeID = c.Int(nullable := false),
                        .Dispensary_DispensaryID = c.Int(nullable := false)
                    }) _
                .PrimaryKey(Function(t) New With { t.PrescriptionType_PrescriptionTypeID, t.Dispensary_DispensaryID }) _
                .ForeignKey("dbo.PrescriptionTypes", Function(t) t.PrescriptionType_PrescriptionTypeID, cascadeDelete := True) _
                .ForeignKey("dbo.Dispensaries", Function(t) t.Dispensary_DispensaryID, cascadeDelete := True) _
                .Index(Function(t) t.PrescriptionType_PrescriptionTypeID) _
                .Index(Function(t) t.Dispensary_DispensaryID)
            
            ' Join between order-type mappings and prescription types. Its column names repeat the
            ' full key names of both sides, and both foreign keys cascade.
            CreateTable(
                "dbo.EPrescribeOrderTypeMappingPrescriptionTypes",
                Function(c) New With
                    {
                        .EPrescribeOrderTypeMapping_EPrescribeOrderTypeMappingID = c.Int(nullable := false),
                        .PrescriptionType_PrescriptionTypeID = c.Int(nullable := false)
                    }) _
                .PrimaryKey(Function(t) New With { t.EPrescribeOrderTypeMapping_EPrescribeOrderTypeMappingID, t.PrescriptionType_PrescriptionTypeID }) _
                .ForeignKey("dbo.EPrescribeOrderTypeMappings", Function(t) t.EPrescribeOrderTypeMapping_EPrescribeOrderTypeMappingID, cascadeDelete := True) _
                .ForeignKey("dbo.PrescriptionTypes", Function(t) t.PrescriptionType_PrescriptionTypeID, cascadeDelete := True) _
                .Index(Function(t) t.EPrescribeOrderTypeMapping_EPrescribeOrderTypeMappingID) _
                .Index(Function(t) t.PrescriptionType_PrescriptionTypeID)
            
            ' Join pairing dispensaries with printers. Deleting either side removes its pairs,
            ' unlike the non-cascading printer links from users and prescriptions.
            CreateTable(
                "dbo.DispensaryPrinters",
                Function(c) New With
                    {
                        .Dispensary_DispensaryID = c.Int(nullable := false),
                        .Printer_PrinterID = c.Int(nullable := false)
                    }) _
                .PrimaryKey(Function(t) New With { t.Dispensary_DispensaryID, t.Printer_PrinterID }) _
                .ForeignKey("dbo.Dispensaries", Function(t) t.Dispensary_DispensaryID, cascadeDelete := True) _
                .ForeignKey("dbo.Printers", Function(t) t.Printer_PrinterID, cascadeDelete := True) _
                .Index(Function(t) t.Dispensary_DispensaryID) _
                .Index(Function(t) t.Printer_PrinterID)
            
        End Sub
        
    End Class
End Namespace
