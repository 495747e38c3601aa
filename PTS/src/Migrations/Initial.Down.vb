' Undoes the initial Entity Framework 6 code-first schema by removing every object it created, in
' three passes: foreign keys, then indexes, then tables. Each call only queues a migration
' operation, and the SQL generator turns the list into statements run in the order written, so the
' order of the groups matters. The constraints go first because SQL Server will not drop a table
' that another table's foreign key still references. Running this deletes all application data,
' including the ASP.NET Identity users, roles, logins and claims.
Imports System.Data.Entity.Migrations
Namespace Migrations
    
    Public Partial Class Initial
        Inherits DbMigration
    
        ''' <summary>
        ''' Each DropForeignKey names the dependent table, the dependent column and the principal
        ''' table, and EF rebuilds the default constraint name from those three. If a constraint was
        ''' created with a custom name, these arguments would not match it and the drop would fail.
        ''' </summary>
        Public Overrides Sub Down()
            ' Every foreign key is removed before any table is dropped, so the DropTable order
            ' further down does not have to follow the reference graph. Any foreign key added to
            ' the schema later must also be dropped here, or its table drop will fail.
            DropForeignKey("dbo.Signatures", "PTSUserID", "dbo.AspNetUsers")
            DropForeignKey("dbo.AspNetUserRoles", "UserId", "dbo.AspNetUsers")
            ' AspNetUsers is both a dependent table and a principal table here. Dispensaries
            ' references AspNetUsers through PTSUser_Id, and AspNetUsers references Dispensaries
            ' through DefaultDispensary_DispensaryID and Dispensary_DispensaryID. No drop order
            ' could satisfy that cycle unless the constraints are removed first.
            DropForeignKey("dbo.AspNetUsers", "Role_RoleID", "dbo.Roles")
            DropForeignKey("dbo.AspNetUserLogins", "UserId", "dbo.AspNetUsers")
            DropForeignKey("dbo.Dispensaries", "PTSUser_Id", "dbo.AspNetUsers")
            DropForeignKey("dbo.AspNetUsers", "DefaultDispensary_DispensaryID", "dbo.Dispensaries")
            DropForeignKey("dbo.AspNetUsers", "DefaultBookinWard_WardID", "dbo.Wards")
            DropForeignKey("dbo.AspNetUsers", "DefaultBookinType_PrescriptionTypeID", "dbo.PrescriptionTypes")
            DropForeignKey("dbo.AspNetUsers", "DefaultBookinPrinter_PrinterID", "dbo.Printers")
            DropForeignKey("dbo.AspNetUsers", "Dispensary_DispensaryID", "dbo.Dispensaries")
            ' DispensaryPrinters, EPrescribeOrderTypeMappingPrescriptionTypes,
            ' PrescriptionTypeDispensaries, RoleActivities and BagWards each have two keys
            ' dropped, one for each table they link. Column names in the Name_KeyName form, such
            ' as Printer_PrinterID, follow EF's convention for associations that have no foreign
            ' key property.
            DropForeignKey("dbo.DispensaryPrinters", "Printer_PrinterID", "dbo.Printers")
            DropForeignKey("dbo.DispensaryPrinters", "Dispensary_DispensaryID", "dbo.Dispensaries")
            DropForeignKey("dbo.PrescriptionTypeNotes", "PrescriptionTypeID", "dbo.PrescriptionTypes")
            DropForeignKey("dbo.PrescriptionTypeNotes", "NoteID", "dbo.Notes")
            DropForeignKey("dbo.EPrescribeOrderTypeMappingPrescriptionTypes", "PrescriptionType_PrescriptionTypeID", "dbo.PrescriptionTypes")
            DropForeignKey("dbo.EPrescribeOrderTypeMappingPrescriptionTypes", "EPrescribeOrderTypeMapping_EPrescribeOrderTypeMappingID", "dbo.EPrescribeOrderTypeMappings")
            DropForeignKey("dbo.PrescriptionTypeDispensaries", "Dispensary_DispensaryID", "dbo.Dispensaries")
            DropForeignKey("dbo.PrescriptionTypeDispensaries", "PrescriptionType_PrescriptionTypeID", "dbo.PrescriptionTypes")
            DropForeignKey("dbo.WardGroups", "Ward_WardID", "dbo.Wards")
            DropForeignKey("dbo.Prescriptions", "Ward_WardID", "dbo.Wards")
            DropForeignKey("dbo.Prescriptions", "Printer_PrinterID", "dbo.Printers")
            DropForeignKey("dbo.PrescriptionNotes", "PTSUserID", "dbo.AspNetUsers")
            DropForeignKey("dbo.PrescriptionNotes", "PrescriptionID", "dbo.Prescriptions")
            DropForeignKey("dbo.PrescriptionNotes", "NoteID", "dbo.Notes")
            ' Notes depends on Activities through ErrorActivity_ActivityID, and Events depends on
            ' Activities through ActivityID. Both constraints must be gone before Activities is
            ' dropped.
            DropForeignKey("dbo.Notes", "ErrorActivity_ActivityID", "dbo.Activities")
            DropForeignKey("dbo.PrescriptionNotes", "DrugPrescribed_DrugID", "dbo.Drugs")
            DropForeignKey("dbo.PrescriptionNotes", "DrugDispensed_DrugID", "dbo.Drugs")
            DropForeignKey("dbo.PrescriptionDrugs", "PrescriptionID", "dbo.Prescriptions")
            DropForeignKey("dbo.PrescriptionDrugs", "DrugID", "dbo.Drugs")
            DropForeignKey("dbo.Prescriptions", "Drug_DrugID", "dbo.Drugs")
            DropForeignKey("dbo.Patients", "Prescription_PrescriptionID", "dbo.Prescriptions")
            DropForeignKey("dbo.Events", "PTSUserID", "dbo.AspNetUsers")
            DropForeignKey("dbo.Events", "PrescriptionID", "dbo.Prescriptions")
            DropForeignKey("dbo.Events", "ActivityID", "dbo.Activities")
            DropForeignKey("dbo.RoleActivities", "Activity_ActivityID", "dbo.Activities")
            DropForeignKey("dbo.RoleActivities", "Role_RoleID", "dbo.Roles")
            DropForeignKey("dbo.Prescriptions", "Dispensary_DispensaryID", "dbo.Dispensaries")
            DropForeignKey("dbo.Prescriptions", "Bag_BagID", "dbo.Bags")
            DropForeignKey("dbo.Dispensaries", "DischargeLounge_WardID", "dbo.Wards")
            DropForeignKey("dbo.BagWards", "Ward_WardID", "dbo.Wards")
            DropForeignKey("dbo.BagWards", "Bag_BagID", "dbo.Bags")
            DropForeignKey("dbo.AspNetUserClaims", "UserId", "dbo.AspNetUsers")
            DropForeignKey("dbo.AspNetUserRoles", "RoleId", "dbo.AspNetRoles")
            ' Indexes given as a column array are resolved to EF's default name, IX_ followed by
            ' the column names. For example, Printer_PrinterID resolves to IX_Printer_PrinterID.
            ' If a column list differs from the one used when the index was created, the derived
            ' name will not exist and the drop fails.
            DropIndex("dbo.DispensaryPrinters", New String() { "Printer_PrinterID" })
            DropIndex("dbo.DispensaryPrinters", New String() { "Dispensary_DispensaryID" })
            DropIndex("dbo.EPrescribeOrderTypeMappingPrescriptionTypes", New String() { "PrescriptionType_PrescriptionTypeID" })
            DropIndex("dbo.EPrescribeOrderTypeMappingPrescriptionTypes", New String() { "EPrescribeOrderTypeMapping_EPrescribeOrderTypeMappingID" })
            DropIndex("dbo.PrescriptionTypeDispensaries", New String() { "Dispensary_DispensaryID" })
            DropIndex("dbo.PrescriptionTypeDispensaries", New String() { "PrescriptionType_PrescriptionTypeID" })
            DropIndex("dbo.RoleActivities", New String() { "Activity_ActivityID" })
            DropIndex("dbo.RoleActivities", New String() { "Role_RoleID" })
            DropIndex("dbo.BagWards", New String() { "Ward_WardID" })
            DropIndex("dbo.BagWards", New String() { "Bag_BagID" })
            DropIndex("dbo.Signatures", New String() { "PTSUserID" })
            DropIndex("dbo.AspNetUserLogins", New String() { "UserId" })
            DropIndex("dbo.PrescriptionTypeNotes", New String() { "NoteID" })
            DropIndex("dbo.PrescriptionTypeNotes", New String() { "PrescriptionTypeID" })
            DropIndex("dbo.WardGroups", New String() { "Ward_WardID" })
            DropIndex("dbo.Notes", New String() { "ErrorActivity_ActivityID" })
            DropIndex("dbo.PrescriptionNotes", New String() { "DrugPrescribed_DrugID" })
            DropIndex("dbo.PrescriptionNotes", New String() { "DrugDispensed_DrugID" })
            DropIndex("dbo.PrescriptionNotes", New String() { "PTSUserID" })
            DropIndex("dbo.PrescriptionNotes", New String() { "NoteID" })
            DropIndex("dbo.PrescriptionNotes", New String() { "PrescriptionID" })
            DropIndex("dbo.PrescriptionDrugs", New String() { "DrugID" })
            DropIndex("dbo.PrescriptionDrugs", New String() { "PrescriptionID" })
            DropIndex("dbo.Patients", New String() { "Prescription_PrescriptionID" })
            DropIndex("dbo.Events", New String() { "PTSUserID" })
            DropIndex("dbo.Events", New String() { "PrescriptionID" })
            DropIndex("dbo.Events", New String() { "ActivityID" })
            DropIndex("dbo.Prescriptions", New String() { "Ward_WardID" })
            DropIndex("dbo.Prescriptions", New String() { "Printer_PrinterID" })
            DropIndex("dbo.Prescriptions", New String() { "Drug_DrugID" })
            DropIndex("dbo.Prescriptions", New String() { "Dispensary_DispensaryID" })
            DropIndex("dbo.Prescriptions", New String() { "Bag_BagID" })
            DropIndex("dbo.Dispensaries", New String() { "PTSUser_Id" })
            DropIndex("dbo.Dispensaries", New String() { "DischargeLounge_WardID" })
            DropIndex("dbo.AspNetUserClaims", New String() { "UserId" })
            DropIndex("dbo.AspNetUsers", New String() { "Role_RoleID" })
            DropIndex("dbo.AspNetUsers", New String() { "DefaultDispensary_DispensaryID" })
            DropIndex("dbo.AspNetUsers", New String() { "DefaultBookinWard_WardID" })
            DropIndex("dbo.AspNetUsers", New String() { "DefaultBookinType_PrescriptionTypeID" })
            DropIndex("dbo.AspNetUsers", New String() { "DefaultBookinPrinter_PrinterID" })
            DropIndex("dbo.AspNetUsers", New String() { "Dispensary_DispensaryID" })
            ' UserNameIndex is dropped by its explicit name, not by its columns, because it was
            ' created under that name rather than the IX_ default. RoleNameIndex on AspNetRoles is
            ' dropped the same way.
            DropIndex("dbo.AspNetUsers", "UserNameIndex")
            DropIndex("dbo.AspNetUserRoles", New String() { "RoleId" })
            DropIndex("dbo.AspNetUserRoles", New String() { "UserId" })
            DropIndex("dbo.AspNetRoles", "RoleNameIndex")
            ' Once all constraints and indexes are gone, the tables can be dropped in this order
            ' without any reference conflict. A DropTable removes its rows along with the table,
            ' and nothing in this method preserves them.
            DropTable("dbo.DispensaryPrinters")
            DropTable("dbo.EPrescribeOrderTypeMappingPrescriptionTypes")
            DropTable("dbo.PrescriptionTypeDispensaries")
            DropTable("dbo.RoleActivities")
            DropTable("dbo.BagWards")
            DropTable("dbo.Signatures")
            DropTable("dbo.AspNetUserLogins")
            DropTable("dbo.PrescriptionTypeNotes")
            DropTable("dbo.EPrescribeOrderTypeMappings")
            DropTable("dbo.PrescriptionTypes")
            DropTable("dbo.WardGroups")
            DropTable("dbo.Notes")
            DropTable("dbo.PrescriptionNotes")
            DropTable("dbo.Drugs")
            DropTable("dbo.PrescriptionDrugs")
            DropTable("dbo.Patients")
            DropTable("dbo.Roles")
            DropTable("dbo.Activities")
            DropTable("dbo.Events")
            ' Prescriptions is dropped after Events, Patients, PrescriptionNotes and
            ' PrescriptionDrugs. Those tables referenced Prescriptions, and with their keys
            ' already removed, dropping it here cannot be blocked.
            DropTable("dbo.Prescriptions")
            DropTable("dbo.Bags")
            DropTable("dbo.Wards")
            DropTable("dbo.Dispensaries")
            DropTable("dbo.Printers")
            DropTable("dbo.AspNetUserClaims")
            ' The Identity tables AspNetUsers, AspNetUserClaims, AspNetUserRoles and AspNetRoles
            ' are dropped last. The join table AspNetUserRoles still goes after AspNetUsers, which
            ' is possible only because its UserId and RoleId constraints were removed in the first
            ' pass.
            DropTable("dbo.AspNetUsers")
            DropTable("dbo.AspNetUserRoles")
            DropTable("dbo.AspNetRoles")
        End Sub
    End Class
End Namespace
