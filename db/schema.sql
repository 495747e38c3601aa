-- MySql script
CREATE TABLE `Activities`(
	`ActivityID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`Description` nvarchar (100) NOT NULL, 
	`PrescriptionRelated` bool NOT NULL, 
	`Colour` nvarchar (6), 
	`Instant` bool NOT NULL, 
	`CheckNoOfItems` bool NOT NULL, 
	`ShowOnErrorRecordings` bool NOT NULL, 
	`TargetElapsedMins` int NOT NULL, 
	`ChartOrder` int NOT NULL);

ALTER TABLE `Activities` ADD PRIMARY KEY (ActivityID);


CREATE TABLE `JobRoles`(
	`JobRoleID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`Description` nvarchar (100) NOT NULL);

ALTER TABLE `JobRoles` ADD PRIMARY KEY (JobRoleID);


CREATE TABLE `NoteRolePermissions`(
	`NoteRolePermissionID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`NoteID` int NOT NULL, 
	`JobRoleID` int NOT NULL, 
	`Permission` int NOT NULL);

ALTER TABLE `NoteRolePermissions` ADD PRIMARY KEY (NoteRolePermissionID);


CREATE TABLE `Notes`(
	`NoteID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`Text` longtext NOT NULL, 
	`AbbreviatedText` nvarchar (50) NOT NULL, 
	`NoteType` int NOT NULL, 
	`NoteMinPrescriptionDisplayStatus` int NOT NULL, 
	`DisplayOnLabel` bool NOT NULL, 
	`DisplayOnTicket` bool NOT NULL, 
	`FlagPatient` int NOT NULL, 
	`Icon` nvarchar (30), 
	`IconColour` nvarchar (6), 
	`SendPatientTextMessage` bool NOT NULL, 
	`SendPatientEMailMessage` bool NOT NULL, 
	`SendWardTextMessage` bool NOT NULL, 
	`SendWardEMailMessage` bool NOT NULL, 
	`SendDispensaryTextMessage` bool NOT NULL, 
	`SendDispensaryEMailMessage` bool NOT NULL, 
	`SuspendDuration` int NOT NULL, 
	`ErrorActivityID` int, 
	`HideOnResumption` bool NOT NULL, 
	`ShowWhere` int NOT NULL);

ALTER TABLE `Notes` ADD PRIMARY KEY (NoteID);


CREATE TABLE `PrescriptionTypeRolePermissions`(
	`PrescriptionTypeRolePermissionID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`PrescriptionTypeID` int NOT NULL, 
	`JobRoleID` int NOT NULL, 
	`Permission` int NOT NULL);

ALTER TABLE `PrescriptionTypeRolePermissions` ADD PRIMARY KEY (PrescriptionTypeRolePermissionID);


CREATE TABLE `PrescriptionTypes`(
	`PrescriptionTypeID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`Description` nvarchar (100) NOT NULL, 
	`Abbreviation` nvarchar (10) NOT NULL, 
	`ItemsDescription` nvarchar (50) NOT NULL, 
	`TargetCompletionMins` int NOT NULL, 
	`TargetDeliveryMins` int NOT NULL, 
	`PrintLabels` int NOT NULL, 
	`LabelStyle` int NOT NULL, 
	`PrintTickets` int NOT NULL, 
	`RecordCollection` bool NOT NULL, 
	`RecordDelivery` bool NOT NULL, 
	`NoOfPatientsForBookingIn` int NOT NULL, 
	`SplitMultiplePatients` bool NOT NULL, 
	`ShowNationalID` bool NOT NULL, 
	`ShowLocalID` bool NOT NULL, 
	`ShowVisitNumber` bool NOT NULL, 
	`ShowTitle` bool NOT NULL, 
	`ShowForename` bool NOT NULL, 
	`ShowFamilyname` bool NOT NULL, 
	`ShowGender` bool NOT NULL, 
	`ShowDOB` bool NOT NULL, 
	`ShowMobile` bool NOT NULL, 
	`ShowEMail` bool NOT NULL, 
	`ShowAddress` bool NOT NULL, 
	`ShowDrugs` int NOT NULL, 
	`DrugSourceList` int NOT NULL, 
	`DrugStockType` int NOT NULL, 
	`ShowDoseUnits` bool NOT NULL, 
	`ShowDoseFrequency` bool NOT NULL, 
	`ShowRequestedDateTime` bool NOT NULL, 
	`ShowCostCentres` bool NOT NULL, 
	`AmberMethod` int NOT NULL, 
	`AmberNumber` int NOT NULL, 
	`Active` bool NOT NULL, 
	`SendHL7StatusChangeMessages` bool NOT NULL, 
	`SendHL7ActivityChangeMessages` bool NOT NULL, 
	`RestartDays` int NOT NULL, 
	`Colour` nvarchar (6), 
	`PublicStatusCheckSecurityField` nvarchar (15), 
	`EPrescribeStartType` int NOT NULL, 
	`PrintLabelStatus` int, 
	`ReprintLabelPrinter` int NOT NULL, 
	`ShowOnHomepageStats` bool NOT NULL, 
	`RecalculateTargetCompletionTimeOnStart` bool NOT NULL, 
	`isRegimen` bool NOT NULL, 
	`requiresPassword` bool NOT NULL, 
	`dispensaryCloseNotesDelay` int NOT NULL, 
	`RenrarioIntegration` bool NOT NULL, 
	`ExcludeFromGroupCollection` bool NOT NULL, 
	`ApplicableSchedules` int NOT NULL, 
	`RepeatFrequency` int NOT NULL);

ALTER TABLE `PrescriptionTypes` ADD PRIMARY KEY (PrescriptionTypeID);


CREATE TABLE `Bags`(
	`BagID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`Description` nvarchar (100) NOT NULL, 
	`TypeDescription` nvarchar (100), 
	`Disposable` bool NOT NULL);

ALTER TABLE `Bags` ADD PRIMARY KEY (BagID);


CREATE TABLE `Wards`(
	`WardID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`Description` nvarchar (100) NOT NULL, 
	`IsOpen` bool NOT NULL, 
	`EPrescribingID` longtext, 
	`IsDischargeLounge` bool NOT NULL, 
	`UsingCDKeyHandovers` bool NOT NULL, 
	`BalanceCheckInterval` int NOT NULL);

ALTER TABLE `Wards` ADD PRIMARY KEY (WardID);


CREATE TABLE `WardDispensaries`(
	`WardDispensaryID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`WardID` int NOT NULL, 
	`DispensaryID` int NOT NULL, 
	`isAutomatedDefault` bool NOT NULL);

ALTER TABLE `WardDispensaries` ADD PRIMARY KEY (WardDispensaryID);


CREATE TABLE `Dispensaries`(
	`DispensaryID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`Description` nvarchar (100) NOT NULL, 
	`ClearBookedInBy` bool NOT NULL, 
	`DuplicateCheckDuration` int NOT NULL, 
	`UseQRCodes` bool NOT NULL, 
	`TicketNumberFormat` nvarchar (50) NOT NULL, 
	`TicketNumberResetDuration` int NOT NULL, 
	`TicketNumberStart` int NOT NULL, 
	`TicketNumbersSpanTypes` bool NOT NULL, 
	`MinimumWait` int NOT NULL, 
	`AvgWaitLastHourOnly` bool NOT NULL, 
	`ShowResponsiblePharmacist` bool NOT NULL, 
	`CollectionStatusIncomplete` nvarchar (100), 
	`CollectionStatusReady` nvarchar (100), 
	`CollectionStatusFlagged` nvarchar (100), 
	`MondayOpeningTime` time NOT NULL, 
	`MondayClosingTime` time NOT NULL, 
	`TuesdayOpeningTime` time NOT NULL, 
	`TuesdayClosingTime` time NOT NULL, 
	`WednesdayOpeningTime` time NOT NULL, 
	`WednesdayClosingTime` time NOT NULL, 
	`ThursdayOpeningTime` time NOT NULL, 
	`ThursdayClosingTime` time NOT NULL, 
	`FridayOpeningTime` time NOT NULL, 
	`FridayClosingTime` time NOT NULL, 
	`SaturdayOpeningTime` time NOT NULL, 
	`SaturdayClosingTime` time NOT NULL, 
	`SundayOpeningTime` time NOT NULL, 
	`SundayClosingTime` time NOT NULL, 
	`ContactInformation` longtext, 
	`ShowOnLogin` bool NOT NULL, 
	`EPrescribingID` nvarchar (100), 
	`DefaultEPrescribingUserID` nvarchar (128), 
	`DefaultEPrescribingPrescriptionTypeID` int, 
	`DispensaryClosingActivityID` int, 
	`UsingCDKeyHandovers` bool NOT NULL, 
	`BalanceCheckInterval` int NOT NULL);

ALTER TABLE `Dispensaries` ADD PRIMARY KEY (DispensaryID);


CREATE TABLE `DispensaryBankHolidays`(
	`DispensaryBankHolidayID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`DispensaryID` int NOT NULL, 
	`Date` datetime NOT NULL);

ALTER TABLE `DispensaryBankHolidays` ADD PRIMARY KEY (DispensaryBankHolidayID);


CREATE TABLE `AspNetUsers`(
	`Id` nvarchar (128) NOT NULL, 
	`Name` nvarchar (150) NOT NULL, 
	`ProfRegNo` nvarchar (100), 
	`ReceiveDispensaryNotifications` bool NOT NULL, 
	`DefaultBookinPrinterID` int, 
	`DefaultBookinPrescriptionTypeID` int, 
	`DefaultBookinWardID` int, 
	`JobRoleID` int NOT NULL, 
	`EPrescribingID` nvarchar (100), 
	`PasswordDate` datetime NOT NULL, 
	`IsTemplate` bool NOT NULL, 
	`TemplateUsedOnCreation` int NOT NULL, 
	`PTSActiveDirectoryToJobRoleMapID` int NOT NULL, 
	`Email` nvarchar (256), 
	`EmailConfirmed` bool NOT NULL, 
	`PasswordHash` longtext, 
	`SecurityStamp` longtext, 
	`PhoneNumber` longtext, 
	`PhoneNumberConfirmed` bool NOT NULL, 
	`TwoFactorEnabled` bool NOT NULL, 
	`LockoutEndDateUtc` datetime, 
	`LockoutEnabled` bool NOT NULL, 
	`AccessFailedCount` int NOT NULL, 
	`UserName` nvarchar (256) NOT NULL);

ALTER TABLE `AspNetUsers` ADD PRIMARY KEY (Id);


CREATE TABLE `AspNetUserClaims`(
	`Id` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`UserId` nvarchar (128) NOT NULL, 
	`ClaimType` longtext, 
	`ClaimValue` longtext);

ALTER TABLE `AspNetUserClaims` ADD PRIMARY KEY (Id);


CREATE TABLE `Printers`(
	`PrinterID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`Description` nvarchar (100) NOT NULL, 
	`Path` nvarchar (200) NOT NULL);

ALTER TABLE `Printers` ADD PRIMARY KEY (PrinterID);


CREATE TABLE `DispensaryPrinters`(
	`DispensaryPrinterID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`DispensaryID` int NOT NULL, 
	`PrinterID` int NOT NULL, 
	`isAutomatedDefault` longtext);

ALTER TABLE `DispensaryPrinters` ADD PRIMARY KEY (DispensaryPrinterID);


CREATE TABLE `AspNetUserLogins`(
	`LoginProvider` nvarchar (128) NOT NULL, 
	`ProviderKey` nvarchar (128) NOT NULL, 
	`UserId` nvarchar (128) NOT NULL);

ALTER TABLE `AspNetUserLogins` ADD PRIMARY KEY (LoginProvider, ProviderKey, UserId);


CREATE TABLE `PTSUserPasswords`(
	`PTSUserPasswordID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`PTSUserID` nvarchar (128) NOT NULL, 
	`HashedPassword` longtext NOT NULL, 
	`PasswordDate` datetime NOT NULL);

ALTER TABLE `PTSUserPasswords` ADD PRIMARY KEY (PTSUserPasswordID);


CREATE TABLE `AspNetUserRoles`(
	`UserId` nvarchar (128) NOT NULL, 
	`RoleId` nvarchar (128) NOT NULL);

ALTER TABLE `AspNetUserRoles` ADD PRIMARY KEY (UserId, RoleId);


CREATE TABLE `UserAudits`(
	`UserAuditID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`PTSUserID` nvarchar (128) NOT NULL, 
	`UserName` nvarchar (150) NOT NULL, 
	`DateTime` datetime NOT NULL, 
	`IpAddress` nvarchar (100) NOT NULL, 
	`AuditEvent` int NOT NULL);

ALTER TABLE `UserAudits` ADD PRIMARY KEY (UserAuditID);


CREATE TABLE `UserDispensaries`(
	`UserDispensaryID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`PTSUserId` nvarchar (128), 
	`DispensaryID` int NOT NULL, 
	`isDefault` bool NOT NULL, 
	`displayOnHomepage` bool NOT NULL, 
	`Active` bool NOT NULL);

ALTER TABLE `UserDispensaries` ADD PRIMARY KEY (UserDispensaryID);


CREATE TABLE `UserViews`(
	`UserViewID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`PTSUserID` nvarchar (128) NOT NULL, 
	`HomepageTabID` int NOT NULL, 
	`IsDefault` bool NOT NULL, 
	`TabIndex` int NOT NULL);

ALTER TABLE `UserViews` ADD PRIMARY KEY (UserViewID);


CREATE TABLE `HomepageTabs`(
	`HomepageTabID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`Description` nvarchar (500), 
	`TabStyle` int NOT NULL, 
	`ReportList` longtext, 
	`RefreshSeconds` int NOT NULL, 
	`DisplayPrescriptionStatsOnGroupHeader` bool NOT NULL, 
	`DisplayItemStatsOnGroupHeader` bool NOT NULL, 
	`DisplayAverageWaitOnColStatusGroupHeader` bool NOT NULL, 
	`ShowProgressBar` int NOT NULL, 
	`ShowRelatedBatches` bool NOT NULL, 
	`ShowPrescriptionIds` bool NOT NULL);

ALTER TABLE `HomepageTabs` ADD PRIMARY KEY (HomepageTabID);


CREATE TABLE `HomepageTabFilters`(
	`HomepageTabFilterID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`HomepageTabID` int NOT NULL, 
	`TableToFilter` nvarchar (50), 
	`FieldToFilter` nvarchar (50), 
	`Values` longtext, 
	`FilterGroup` int NOT NULL, 
	`Exclude` bool NOT NULL);

ALTER TABLE `HomepageTabFilters` ADD PRIMARY KEY (HomepageTabFilterID);


CREATE TABLE `HomepageTabSorts`(
	`HomepageTabSortID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`HomepageTabID` int NOT NULL, 
	`TableToSort` nvarchar (50), 
	`FieldToSort` nvarchar (50), 
	`SortIndex` int NOT NULL, 
	`SortDirection` nvarchar (4), 
	`IsGrouping` bool NOT NULL);

ALTER TABLE `HomepageTabSorts` ADD PRIMARY KEY (HomepageTabSortID);


CREATE TABLE `UserWards`(
	`UserWardID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`PTSUserId` nvarchar (128), 
	`WardID` int NOT NULL, 
	`IsDefault` bool NOT NULL);

ALTER TABLE `UserWards` ADD PRIMARY KEY (UserWardID);


CREATE TABLE `DispensaryDrugs`(
	`DispensaryDrugID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`DispensaryID` int NOT NULL, 
	`DrugID` nvarchar (100));

ALTER TABLE `DispensaryDrugs` ADD PRIMARY KEY (DispensaryDrugID);


CREATE TABLE `Drugs`(
	`DrugID` nvarchar (100) NOT NULL, 
	`Description` nvarchar (150) NOT NULL, 
	`Discontinued` bool NOT NULL, 
	`ControlledDrug` int NOT NULL, 
	`DoseUnits` nvarchar (50), 
	`MinDoses` decimal( 18, 2 )  NOT NULL, 
	`Strength` nvarchar (50), 
	`RequiresWitness` bool NOT NULL);

ALTER TABLE `Drugs` ADD PRIMARY KEY (DrugID);


CREATE TABLE `GTINs`(
	`GTINID` nvarchar (20) NOT NULL, 
	`DrugID` nvarchar (100), 
	`Description` longtext);

ALTER TABLE `GTINs` ADD PRIMARY KEY (GTINID);


CREATE TABLE `WardStockItems`(
	`WardStockItemID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`Type` int NOT NULL, 
	`WardID` int, 
	`DispensaryID` int, 
	`DrugID` nvarchar (100) NOT NULL, 
	`NoOfStockDoses` decimal( 18, 2 )  NOT NULL, 
	`NoOfPatientDoses` decimal( 18, 2 )  NOT NULL, 
	`NoOfTTODoses` decimal( 18, 2 )  NOT NULL, 
	`CanBeOrdered` bool NOT NULL);

ALTER TABLE `WardStockItems` ADD PRIMARY KEY (WardStockItemID);


CREATE TABLE `WardDrugs`(
	`WardDrugID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`WardID` int NOT NULL, 
	`DrugID` nvarchar (100), 
	`Stock` bool NOT NULL);

ALTER TABLE `WardDrugs` ADD PRIMARY KEY (WardDrugID);


CREATE TABLE `WardGroups`(
	`WardGroupID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`Description` longtext NOT NULL, 
	`UsedForCollection` bool NOT NULL);

ALTER TABLE `WardGroups` ADD PRIMARY KEY (WardGroupID);


CREATE TABLE `WardGroupTimes`(
	`WardGroupTimeID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`WardGroupID` int NOT NULL, 
	`CollectionTime` nvarchar (5) NOT NULL);

ALTER TABLE `WardGroupTimes` ADD PRIMARY KEY (WardGroupTimeID);


CREATE TABLE `EPrescribeOrderTypeMappings`(
	`EPrescribeOrderTypeMappingID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`OrderType` longtext, 
	`SubType` longtext, 
	`PrescriptionTypeID` int NOT NULL);

ALTER TABLE `EPrescribeOrderTypeMappings` ADD PRIMARY KEY (EPrescribeOrderTypeMappingID);


CREATE TABLE `PrescriptionTypeNotes`(
	`PrescriptionTypeNoteID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`PrescriptionTypeID` int NOT NULL, 
	`NoteID` int NOT NULL, 
	`SendTrigger` int NOT NULL);

ALTER TABLE `PrescriptionTypeNotes` ADD PRIMARY KEY (PrescriptionTypeNoteID);


CREATE TABLE `PrescriptionTypeScanningSequences`(
	`PrescriptionTypeScanningSequenceId` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`PrescriptionTypeId` int NOT NULL, 
	`Sequence` int NOT NULL, 
	`ActivityId` int NOT NULL, 
	`IsOptional` bool NOT NULL, 
	`ePrescribeCutOff` bool NOT NULL);

ALTER TABLE `PrescriptionTypeScanningSequences` ADD PRIMARY KEY (PrescriptionTypeScanningSequenceId);


CREATE TABLE `AppSettings`(
	`AppSettingID` nvarchar (10) NOT NULL, 
	`Name` nvarchar (50) NOT NULL, 
	`Value` nvarchar (2000) NOT NULL, 
	`Description` longtext);

ALTER TABLE `AppSettings` ADD PRIMARY KEY (AppSettingID);


CREATE TABLE `BarcodePageElements`(
	`BarcodePageElementID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`BarcodePageID` int NOT NULL, 
	`BarcodeContent` longtext, 
	`BarcodePageElementType` int NOT NULL, 
	`BarcodeLabel` longtext, 
	`ZIndex` int NOT NULL, 
	`X` int NOT NULL, 
	`Y` int NOT NULL, 
	`Width` int NOT NULL, 
	`Height` int NOT NULL, 
	`Border` int NOT NULL, 
	`TextAlign` nvarchar (15));

ALTER TABLE `BarcodePageElements` ADD PRIMARY KEY (BarcodePageElementID);


CREATE TABLE `BarcodePages`(
	`BarcodePageID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`BarcodeSheetID` int NOT NULL);

ALTER TABLE `BarcodePages` ADD PRIMARY KEY (BarcodePageID);


CREATE TABLE `BarcodeSheets`(
	`BarcodeSheetID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`Description` longtext);

ALTER TABLE `BarcodeSheets` ADD PRIMARY KEY (BarcodeSheetID);


CREATE TABLE `CDKeyHandoverEntries`(
	`CDKeyHandoverEntryID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`HandoverDate` datetime NOT NULL, 
	`WardID` int, 
	`DispensaryID` int, 
	`GiverID` nvarchar (128) NOT NULL, 
	`RecipientID` nvarchar (128) NOT NULL);

ALTER TABLE `CDKeyHandoverEntries` ADD PRIMARY KEY (CDKeyHandoverEntryID);


CREATE TABLE `CDReasonsForAmendment`(
	`CDReasonForAmendmentID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`Description` nvarchar (100) NOT NULL, 
	`Type` int NOT NULL, 
	`ApplicableRegisters` int NOT NULL);

ALTER TABLE `CDReasonsForAmendment` ADD PRIMARY KEY (CDReasonForAmendmentID);


CREATE TABLE `CostCentres`(
	`CostCentreID` nvarchar (10) NOT NULL, 
	`Description` nvarchar (100) NOT NULL, 
	`Active` bool NOT NULL);

ALTER TABLE `CostCentres` ADD PRIMARY KEY (CostCentreID);


CREATE TABLE `Devices`(
	`DeviceID` nvarchar (500) NOT NULL);

ALTER TABLE `Devices` ADD PRIMARY KEY (DeviceID);


CREATE TABLE `Events`(
	`EventID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`IsWaiting` bool NOT NULL, 
	`Started` datetime NOT NULL, 
	`Ended` datetime, 
	`ActivityID` int NOT NULL, 
	`PrescriptionID` int, 
	`PTSUserID` nvarchar (128) NOT NULL);

ALTER TABLE `Events` ADD PRIMARY KEY (EventID);


CREATE TABLE `Prescriptions`(
	`PrescriptionID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`TicketNumber` int, 
	`Created` datetime NOT NULL, 
	`Requested` datetime NOT NULL, 
	`RequestedBy` nvarchar (128), 
	`Started` datetime, 
	`StartedBy` nvarchar (128), 
	`Completed` datetime, 
	`CompletedBy` nvarchar (128), 
	`Collected` datetime, 
	`CollectedBy` nvarchar (128), 
	`Delivered` datetime, 
	`DeliveredBy` nvarchar (128), 
	`Cancelled` datetime, 
	`CancelledBy` nvarchar (128), 
	`Bagged` datetime, 
	`BaggedBy` nvarchar (128), 
	`TargetCompletionTime` datetime NOT NULL, 
	`FixedCompletionTime` bool NOT NULL, 
	`TargetDeliveryTime` datetime, 
	`Status` int NOT NULL, 
	`OriginalDispensaryId` int NOT NULL, 
	`DispensaryId` int NOT NULL, 
	`PrinterId` int NOT NULL, 
	`LabelPrinted` datetime, 
	`BagId` int, 
	`ParentPrescriptionID` int, 
	`RepeatDate` datetime, 
	`PrescriptionTypeId` int NOT NULL, 
	`OriginalPrescriptionTypeId` int NOT NULL, 
	`OriginatingWardId` int NOT NULL, 
	`CurrentWardId` int NOT NULL);

ALTER TABLE `Prescriptions` ADD PRIMARY KEY (PrescriptionID);


CREATE TABLE `PrescriptionAttachments`(
	`PrescriptionAttachmentID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`PrescriptionID` int NOT NULL, 
	`FileName` nvarchar (128) NOT NULL, 
	`PTSUserID` nvarchar (128) NOT NULL, 
	`DateAdded` datetime NOT NULL, 
	`Data` longblob NOT NULL, 
	`MimeType` nvarchar (100) NOT NULL);

ALTER TABLE `PrescriptionAttachments` ADD PRIMARY KEY (PrescriptionAttachmentID);


CREATE TABLE `Patients`(
	`PatientID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`PrescriptionId` int NOT NULL, 
	`NationalID` nvarchar (100), 
	`LocalID` nvarchar (100), 
	`Title` int NOT NULL, 
	`Forename` nvarchar (100), 
	`FamilyName` nvarchar (100), 
	`Gender` int NOT NULL, 
	`Mobile` nvarchar (100), 
	`EMail` nvarchar (100), 
	`DOB` datetime, 
	`Address` longtext, 
	`NoOfItems` int NOT NULL, 
	`NoOfItemsDispensed` int NOT NULL, 
	`VisitNumber` nvarchar (50), 
	`CostCentreID` nvarchar (10));

ALTER TABLE `Patients` ADD PRIMARY KEY (PatientID);


CREATE TABLE `PatientDrugs`(
	`PatientDrugID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`PatientID` int NOT NULL, 
	`DrugID` nvarchar (100), 
	`uniqueDrugID` nvarchar (50), 
	`NoOfDoses` decimal( 18, 2 )  NOT NULL, 
	`NoOfDosesDispensed` decimal( 18, 2 )  NOT NULL, 
	`DoseFrequency` nvarchar (1000));

ALTER TABLE `PatientDrugs` ADD PRIMARY KEY (PatientDrugID);


CREATE TABLE `PrescriptionChangeAudits`(
	`PrescriptionChangeAuditID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`PrescriptionID` int NOT NULL, 
	`UserID` nvarchar (128) NOT NULL, 
	`DateOfChange` datetime NOT NULL, 
	`TypeOfChange` int NOT NULL, 
	`EntityChanged` nvarchar (50) NOT NULL, 
	`EntityID` int NOT NULL, 
	`FieldChanged` nvarchar (50) NOT NULL, 
	`OldValue` nvarchar (1000), 
	`NewValue` nvarchar (1000));

ALTER TABLE `PrescriptionChangeAudits` ADD PRIMARY KEY (PrescriptionChangeAuditID);


CREATE TABLE `PrescriptionNotes`(
	`PrescriptionNoteID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`PrescriptionID` int NOT NULL, 
	`NoteID` int NOT NULL, 
	`RecordedByID` nvarchar (128), 
	`DateRecorded` datetime NOT NULL, 
	`Text` longtext, 
	`DisplayOnLabel` bool NOT NULL, 
	`DisplayOnTicket` bool NOT NULL, 
	`FlagPatient` int NOT NULL, 
	`Icon` nvarchar (30), 
	`IconColour` nvarchar (6), 
	`PatientTextMessageStatus` int NOT NULL, 
	`PatientEMailMessageStatus` int NOT NULL, 
	`WardTextMessageStatus` int NOT NULL, 
	`WardEMailMessageStatus` int NOT NULL, 
	`DispensaryTextMessageStatus` int NOT NULL, 
	`DispensaryEMailMessageStatus` int NOT NULL, 
	`SignatureType` int, 
	`Signature` longtext, 
	`SignatureUserID` nvarchar (128), 
	`DrugDispensedID` nvarchar (100), 
	`DrugRequestedID` nvarchar (100));

ALTER TABLE `PrescriptionNotes` ADD PRIMARY KEY (PrescriptionNoteID);


CREATE TABLE `PTSActiveDirectoryToJobRoleMaps`(
	`PTSActiveDirectoryToJobRoleMapID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`ADPrincipleName` nvarchar (100) NOT NULL, 
	`Priority` int NOT NULL, 
	`JobRoleID` int NOT NULL, 
	`WardOrDispensaryIds` longtext NOT NULL, 
	`DefaultWardOrDispensaryID` int NOT NULL);

ALTER TABLE `PTSActiveDirectoryToJobRoleMaps` ADD PRIMARY KEY (PTSActiveDirectoryToJobRoleMapID);


CREATE TABLE `PTSAPINotes`(
	`PTSAPINoteID` CHAR(36) BINARY NOT NULL, 
	`userBarcode` longtext, 
	`NoteId` int NOT NULL, 
	`Text` longtext, 
	`targetId` int, 
	`targetType` int NOT NULL, 
	`dateRecorded` datetime, 
	`DrugDispensedId` longtext, 
	`DrugRequestedId` longtext, 
	`noteDate` datetime, 
	`requiredNoteDate` datetime, 
	`requestedNoteDate` datetime, 
	`noteFreeText` longtext, 
	`signatureText` longtext, 
	`signatureType` int NOT NULL, 
	`signaturePTSUserID` nvarchar (128));

ALTER TABLE `PTSAPINotes` ADD PRIMARY KEY (PTSAPINoteID);


CREATE TABLE `RegimenItems`(
	`RegimenItemID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`RegimenID` int NOT NULL, 
	`PrescriptionTypeID` int NOT NULL, 
	`DrugID` nvarchar (100) NOT NULL, 
	`Schedule` int NOT NULL, 
	`Doses` decimal( 18, 2 )  NOT NULL, 
	`WeeklyRepititions` int NOT NULL, 
	`RepetitionType` int NOT NULL);

ALTER TABLE `RegimenItems` ADD PRIMARY KEY (RegimenItemID);


CREATE TABLE `Regimens`(
	`RegimenID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`Description` nvarchar (100));

ALTER TABLE `Regimens` ADD PRIMARY KEY (RegimenID);


CREATE TABLE `ResponsiblePharmacists`(
	`ResponsiblePharmacistID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`PTSUserID` nvarchar (128), 
	`DispensaryID` int NOT NULL, 
	`Started` datetime NOT NULL, 
	`Ended` datetime, 
	`Recorded` datetime NOT NULL, 
	`RecordedByID` nvarchar (128));

ALTER TABLE `ResponsiblePharmacists` ADD PRIMARY KEY (ResponsiblePharmacistID);


CREATE TABLE `AspNetRoles`(
	`Id` nvarchar (128) NOT NULL, 
	`Name` nvarchar (256) NOT NULL);

ALTER TABLE `AspNetRoles` ADD PRIMARY KEY (Id);


CREATE TABLE `StatusScreenMessages`(
	`StatusScreenMessageID` int NOT NULL AUTO_INCREMENT UNIQUE, 
	`MessageText` longtext NOT NULL, 
	`MessageType` int NOT NULL, 
	`MessageFilter` int NOT NULL, 
	`MessageFilterValues` longtext, 
	`Active` bool NOT NULL, 
	`MessagePosition` int NOT NULL, 
	`SecondsDuration` int NOT NULL);

ALTER TABLE `StatusScreenMessages` ADD PRIMARY KEY (StatusScreenMessageID);


CREATE TABLE `TimelineEvents`(
	`TimelineEventID` CHAR(36) BINARY NOT NULL, 
	`TimelineEventType` int NOT NULL, 
	`Started` datetime NOT NULL, 
	`Ended` datetime, 
	`RelatedObjectId` int NOT NULL, 
	`HeaderText` longtext, 
	`DetailText` longtext, 
	`Icon` longtext, 
	`IconColour` longtext, 
	`RelatedUserId` longtext, 
	`PatientContacted` bool NOT NULL);

ALTER TABLE `TimelineEvents` ADD PRIMARY KEY (TimelineEventID);


CREATE TABLE `WardStockTransactions`(
	`WardStockTransactionID` bigint NOT NULL AUTO_INCREMENT UNIQUE, 
	`WardStockItemID` int NOT NULL, 
	`TransactionDate` datetime NOT NULL, 
	`NoOfStockDoses` decimal( 18, 2 ) , 
	`NoOfPatientDoses` decimal( 18, 2 ) , 
	`NoOfTTODoses` decimal( 18, 2 ) , 
	`RequisitionNumber` nvarchar (100), 
	`PatientID` nvarchar (100), 
	`Supplier` nvarchar (250), 
	`WardID` int, 
	`PatientName` nvarchar (1000), 
	`PrescriptionID` int, 
	`TransactionType` int NOT NULL, 
	`InstigatorID` nvarchar (128) NOT NULL, 
	`WitnessID` nvarchar (128), 
	`ReasonNotes` longtext, 
	`CDReasonForAmendmentID` int, 
	`RunningTotal` decimal( 18, 2 )  NOT NULL);

ALTER TABLE `WardStockTransactions` ADD PRIMARY KEY (WardStockTransactionID);


CREATE TABLE `JobRoleActivities`(
	`JobRole_JobRoleID` int NOT NULL, 
	`Activity_ActivityID` int NOT NULL);

ALTER TABLE `JobRoleActivities` ADD PRIMARY KEY (JobRole_JobRoleID, Activity_ActivityID);


CREATE TABLE `BagPrescriptionTypes`(
	`Bag_BagID` int NOT NULL, 
	`PrescriptionType_PrescriptionTypeID` int NOT NULL);

ALTER TABLE `BagPrescriptionTypes` ADD PRIMARY KEY (Bag_BagID, PrescriptionType_PrescriptionTypeID);


CREATE TABLE `WardBags`(
	`Ward_WardID` int NOT NULL, 
	`Bag_BagID` int NOT NULL);

ALTER TABLE `WardBags` ADD PRIMARY KEY (Ward_WardID, Bag_BagID);


CREATE TABLE `DispensaryPrescriptionTypes`(
	`Dispensary_DispensaryID` int NOT NULL, 
	`PrescriptionType_PrescriptionTypeID` int NOT NULL);

ALTER TABLE `DispensaryPrescriptionTypes` ADD PRIMARY KEY (Dispensary_DispensaryID, PrescriptionType_PrescriptionTypeID);


CREATE TABLE `WardGroupWards`(
	`WardGroup_WardGroupID` int NOT NULL, 
	`Ward_WardID` int NOT NULL);

ALTER TABLE `WardGroupWards` ADD PRIMARY KEY (WardGroup_WardGroupID, Ward_WardID);


CREATE TABLE `Scanners`(
	`DeviceID` nvarchar (500) NOT NULL);

ALTER TABLE `Scanners` ADD PRIMARY KEY (DeviceID);


ALTER TABLE `JobRoleActivities` ADD CONSTRAINT JobRole_Activities_Source
	 FOREIGN KEY (JobRole_JobRoleID)
	REFERENCES JobRoles (JobRoleID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `JobRoleActivities` ADD CONSTRAINT JobRole_Activities_Target
	 FOREIGN KEY (Activity_ActivityID)
	REFERENCES Activities (ActivityID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `NoteRolePermissions` ADD KEY (`JobRoleID`);
ALTER TABLE `NoteRolePermissions` ADD CONSTRAINT NoteRolePermission_JobRole
	 FOREIGN KEY (JobRoleID)
	REFERENCES JobRoles (JobRoleID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `Notes` ADD KEY (`ErrorActivityID`);
ALTER TABLE `Notes` ADD CONSTRAINT Note_ErrorActivity
	 FOREIGN KEY (ErrorActivityID)
	REFERENCES Activities (ActivityID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `NoteRolePermissions` ADD KEY (`NoteID`);
ALTER TABLE `NoteRolePermissions` ADD CONSTRAINT Note_NoteRolePermissions
	 FOREIGN KEY (NoteID)
	REFERENCES Notes (NoteID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionTypeRolePermissions` ADD KEY (`JobRoleID`);
ALTER TABLE `PrescriptionTypeRolePermissions` ADD CONSTRAINT PrescriptionTypeRolePermission_JobRole
	 FOREIGN KEY (JobRoleID)
	REFERENCES JobRoles (JobRoleID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `BagPrescriptionTypes` ADD CONSTRAINT Bag_PrescriptionTypes_Source
	 FOREIGN KEY (Bag_BagID)
	REFERENCES Bags (BagID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `BagPrescriptionTypes` ADD CONSTRAINT Bag_PrescriptionTypes_Target
	 FOREIGN KEY (PrescriptionType_PrescriptionTypeID)
	REFERENCES PrescriptionTypes (PrescriptionTypeID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `WardBags` ADD CONSTRAINT Ward_Bags_Source
	 FOREIGN KEY (Ward_WardID)
	REFERENCES Wards (WardID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `WardBags` ADD CONSTRAINT Ward_Bags_Target
	 FOREIGN KEY (Bag_BagID)
	REFERENCES Bags (BagID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `DispensaryBankHolidays` ADD KEY (`DispensaryID`);
ALTER TABLE `DispensaryBankHolidays` ADD CONSTRAINT Dispensary_BankHolidays
	 FOREIGN KEY (DispensaryID)
	REFERENCES Dispensaries (DispensaryID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `AspNetUserClaims` ADD KEY (`UserId`);
ALTER TABLE `AspNetUserClaims` ADD CONSTRAINT PTSUser_Claims
	 FOREIGN KEY (UserId)
	REFERENCES AspNetUsers (Id)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `AspNetUsers` ADD KEY (`DefaultBookinPrescriptionTypeID`);
ALTER TABLE `AspNetUsers` ADD CONSTRAINT PTSUser_DefaultBookinPrescriptionType
	 FOREIGN KEY (DefaultBookinPrescriptionTypeID)
	REFERENCES PrescriptionTypes (PrescriptionTypeID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `DispensaryPrinters` ADD KEY (`DispensaryID`);
ALTER TABLE `DispensaryPrinters` ADD CONSTRAINT DispensaryPrinter_Dispensary
	 FOREIGN KEY (DispensaryID)
	REFERENCES Dispensaries (DispensaryID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `DispensaryPrinters` ADD KEY (`PrinterID`);
ALTER TABLE `DispensaryPrinters` ADD CONSTRAINT DispensaryPrinter_Printer
	 FOREIGN KEY (PrinterID)
	REFERENCES Printers (PrinterID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `AspNetUsers` ADD KEY (`DefaultBookinPrinterID`);
ALTER TABLE `AspNetUsers` ADD CONSTRAINT PTSUser_DefaultBookinPrinter
	 FOREIGN KEY (DefaultBookinPrinterID)
	REFERENCES Printers (PrinterID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `AspNetUsers` ADD KEY (`DefaultBookinWardID`);
ALTER TABLE `AspNetUsers` ADD CONSTRAINT PTSUser_DefaultBookinWard
	 FOREIGN KEY (DefaultBookinWardID)
	REFERENCES Wards (WardID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `AspNetUsers` ADD KEY (`JobRoleID`);
ALTER TABLE `AspNetUsers` ADD CONSTRAINT PTSUser_JobRole
	 FOREIGN KEY (JobRoleID)
	REFERENCES JobRoles (JobRoleID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `AspNetUserLogins` ADD CONSTRAINT PTSUser_Logins
	 FOREIGN KEY (UserId)
	REFERENCES AspNetUsers (Id)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PTSUserPasswords` ADD KEY (`PTSUserID`);
ALTER TABLE `PTSUserPasswords` ADD CONSTRAINT PTSUserPassword_PTSUser
	 FOREIGN KEY (PTSUserID)
	REFERENCES AspNetUsers (Id)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `AspNetUserRoles` ADD CONSTRAINT PTSUser_Roles
	 FOREIGN KEY (UserId)
	REFERENCES AspNetUsers (Id)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `UserAudits` ADD KEY (`PTSUserID`);
ALTER TABLE `UserAudits` ADD CONSTRAINT UserAudit_PTSUser
	 FOREIGN KEY (PTSUserID)
	REFERENCES AspNetUsers (Id)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `UserDispensaries` ADD KEY (`DispensaryID`);
ALTER TABLE `UserDispensaries` ADD CONSTRAINT UserDispensary_Dispensary
	 FOREIGN KEY (DispensaryID)
	REFERENCES Dispensaries (DispensaryID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `UserDispensaries` ADD KEY (`PTSUserId`);
ALTER TABLE `UserDispensaries` ADD CONSTRAINT UserDispensary_PTSUser
	 FOREIGN KEY (PTSUserId)
	REFERENCES AspNetUsers (Id)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `HomepageTabFilters` ADD KEY (`HomepageTabID`);
ALTER TABLE `HomepageTabFilters` ADD CONSTRAINT HomepageTabFilter_HomepageTab
	 FOREIGN KEY (HomepageTabID)
	REFERENCES HomepageTabs (HomepageTabID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `HomepageTabSorts` ADD KEY (`HomepageTabID`);
ALTER TABLE `HomepageTabSorts` ADD CONSTRAINT HomepageTabSort_HomepageTab
	 FOREIGN KEY (HomepageTabID)
	REFERENCES HomepageTabs (HomepageTabID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `UserViews` ADD KEY (`HomepageTabID`);
ALTER TABLE `UserViews` ADD CONSTRAINT UserView_HomepageTab
	 FOREIGN KEY (HomepageTabID)
	REFERENCES HomepageTabs (HomepageTabID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `UserViews` ADD KEY (`PTSUserID`);
ALTER TABLE `UserViews` ADD CONSTRAINT UserView_PTSUser
	 FOREIGN KEY (PTSUserID)
	REFERENCES AspNetUsers (Id)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `UserWards` ADD KEY (`PTSUserId`);
ALTER TABLE `UserWards` ADD CONSTRAINT UserWard_PTSUser
	 FOREIGN KEY (PTSUserId)
	REFERENCES AspNetUsers (Id)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `UserWards` ADD KEY (`WardID`);
ALTER TABLE `UserWards` ADD CONSTRAINT UserWard_Ward
	 FOREIGN KEY (WardID)
	REFERENCES Wards (WardID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `Dispensaries` ADD KEY (`DefaultEPrescribingUserID`);
ALTER TABLE `Dispensaries` ADD CONSTRAINT Dispensary_DefaultEPrescribingUser
	 FOREIGN KEY (DefaultEPrescribingUserID)
	REFERENCES AspNetUsers (Id)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `Dispensaries` ADD KEY (`DispensaryClosingActivityID`);
ALTER TABLE `Dispensaries` ADD CONSTRAINT Dispensary_DispensaryClosingActivity
	 FOREIGN KEY (DispensaryClosingActivityID)
	REFERENCES Activities (ActivityID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `GTINs` ADD KEY (`DrugID`);
ALTER TABLE `GTINs` ADD CONSTRAINT GTIN_Drug
	 FOREIGN KEY (DrugID)
	REFERENCES Drugs (DrugID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `DispensaryDrugs` ADD KEY (`DrugID`);
ALTER TABLE `DispensaryDrugs` ADD CONSTRAINT DispensaryDrug_Drug
	 FOREIGN KEY (DrugID)
	REFERENCES Drugs (DrugID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `DispensaryDrugs` ADD KEY (`DispensaryID`);
ALTER TABLE `DispensaryDrugs` ADD CONSTRAINT Dispensary_Drugs
	 FOREIGN KEY (DispensaryID)
	REFERENCES Dispensaries (DispensaryID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `DispensaryPrescriptionTypes` ADD CONSTRAINT Dispensary_PrescriptionTypes_Source
	 FOREIGN KEY (Dispensary_DispensaryID)
	REFERENCES Dispensaries (DispensaryID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `DispensaryPrescriptionTypes` ADD CONSTRAINT Dispensary_PrescriptionTypes_Target
	 FOREIGN KEY (PrescriptionType_PrescriptionTypeID)
	REFERENCES PrescriptionTypes (PrescriptionTypeID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `WardDispensaries` ADD KEY (`DispensaryID`);
ALTER TABLE `WardDispensaries` ADD CONSTRAINT Dispensary_Wards
	 FOREIGN KEY (DispensaryID)
	REFERENCES Dispensaries (DispensaryID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `WardStockItems` ADD KEY (`DispensaryID`);
ALTER TABLE `WardStockItems` ADD CONSTRAINT WardStockItem_Dispensary
	 FOREIGN KEY (DispensaryID)
	REFERENCES Dispensaries (DispensaryID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `WardStockItems` ADD KEY (`DrugID`);
ALTER TABLE `WardStockItems` ADD CONSTRAINT WardStockItem_Drug
	 FOREIGN KEY (DrugID)
	REFERENCES Drugs (DrugID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `WardStockItems` ADD KEY (`WardID`);
ALTER TABLE `WardStockItems` ADD CONSTRAINT WardStockItem_Ward
	 FOREIGN KEY (WardID)
	REFERENCES Wards (WardID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `WardDispensaries` ADD KEY (`WardID`);
ALTER TABLE `WardDispensaries` ADD CONSTRAINT WardDispensary_Ward
	 FOREIGN KEY (WardID)
	REFERENCES Wards (WardID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `WardDrugs` ADD KEY (`DrugID`);
ALTER TABLE `WardDrugs` ADD CONSTRAINT WardDrug_Drug
	 FOREIGN KEY (DrugID)
	REFERENCES Drugs (DrugID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `WardDrugs` ADD KEY (`WardID`);
ALTER TABLE `WardDrugs` ADD CONSTRAINT WardDrug_Ward
	 FOREIGN KEY (WardID)
	REFERENCES Wards (WardID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `WardGroupTimes` ADD KEY (`WardGroupID`);
ALTER TABLE `WardGroupTimes` ADD CONSTRAINT WardGroupTime_WardGroup
	 FOREIGN KEY (WardGroupID)
	REFERENCES WardGroups (WardGroupID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `WardGroupWards` ADD CONSTRAINT WardGroup_Wards_Source
	 FOREIGN KEY (WardGroup_WardGroupID)
	REFERENCES WardGroups (WardGroupID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `WardGroupWards` ADD CONSTRAINT WardGroup_Wards_Target
	 FOREIGN KEY (Ward_WardID)
	REFERENCES Wards (WardID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `EPrescribeOrderTypeMappings` ADD KEY (`PrescriptionTypeID`);
ALTER TABLE `EPrescribeOrderTypeMappings` ADD CONSTRAINT EPrescribeOrderTypeMapping_PrescriptionType
	 FOREIGN KEY (PrescriptionTypeID)
	REFERENCES PrescriptionTypes (PrescriptionTypeID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionTypeNotes` ADD KEY (`NoteID`);
ALTER TABLE `PrescriptionTypeNotes` ADD CONSTRAINT PrescriptionTypeNote_Note
	 FOREIGN KEY (NoteID)
	REFERENCES Notes (NoteID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionTypeNotes` ADD KEY (`PrescriptionTypeID`);
ALTER TABLE `PrescriptionTypeNotes` ADD CONSTRAINT PrescriptionTypeNote_PrescriptionType
	 FOREIGN KEY (PrescriptionTypeID)
	REFERENCES PrescriptionTypes (PrescriptionTypeID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionTypeRolePermissions` ADD KEY (`PrescriptionTypeID`);
ALTER TABLE `PrescriptionTypeRolePermissions` ADD CONSTRAINT PrescriptionType_PrescriptionTypeRolePermissions
	 FOREIGN KEY (PrescriptionTypeID)
	REFERENCES PrescriptionTypes (PrescriptionTypeID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionTypeScanningSequences` ADD KEY (`ActivityId`);
ALTER TABLE `PrescriptionTypeScanningSequences` ADD CONSTRAINT PrescriptionTypeScanningSequence_Activity
	 FOREIGN KEY (ActivityId)
	REFERENCES Activities (ActivityID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionTypeScanningSequences` ADD KEY (`PrescriptionTypeId`);
ALTER TABLE `PrescriptionTypeScanningSequences` ADD CONSTRAINT PrescriptionTypeScanningSequence_PrescriptionType
	 FOREIGN KEY (PrescriptionTypeId)
	REFERENCES PrescriptionTypes (PrescriptionTypeID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `BarcodePages` ADD KEY (`BarcodeSheetID`);
ALTER TABLE `BarcodePages` ADD CONSTRAINT BarcodeSheet_Pages
	 FOREIGN KEY (BarcodeSheetID)
	REFERENCES BarcodeSheets (BarcodeSheetID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `BarcodePageElements` ADD KEY (`BarcodePageID`);
ALTER TABLE `BarcodePageElements` ADD CONSTRAINT BarcodePage_PageElements
	 FOREIGN KEY (BarcodePageID)
	REFERENCES BarcodePages (BarcodePageID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `CDKeyHandoverEntries` ADD KEY (`DispensaryID`);
ALTER TABLE `CDKeyHandoverEntries` ADD CONSTRAINT CDKeyHandoverEntry_Dispensary
	 FOREIGN KEY (DispensaryID)
	REFERENCES Dispensaries (DispensaryID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `CDKeyHandoverEntries` ADD KEY (`GiverID`);
ALTER TABLE `CDKeyHandoverEntries` ADD CONSTRAINT CDKeyHandoverEntry_Giver
	 FOREIGN KEY (GiverID)
	REFERENCES AspNetUsers (Id)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `CDKeyHandoverEntries` ADD KEY (`RecipientID`);
ALTER TABLE `CDKeyHandoverEntries` ADD CONSTRAINT CDKeyHandoverEntry_Recipient
	 FOREIGN KEY (RecipientID)
	REFERENCES AspNetUsers (Id)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `CDKeyHandoverEntries` ADD KEY (`WardID`);
ALTER TABLE `CDKeyHandoverEntries` ADD CONSTRAINT CDKeyHandoverEntry_Ward
	 FOREIGN KEY (WardID)
	REFERENCES Wards (WardID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `Events` ADD KEY (`ActivityID`);
ALTER TABLE `Events` ADD CONSTRAINT Event_Activity
	 FOREIGN KEY (ActivityID)
	REFERENCES Activities (ActivityID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionAttachments` ADD KEY (`PTSUserID`);
ALTER TABLE `PrescriptionAttachments` ADD CONSTRAINT PrescriptionAttachment_PTSUser
	 FOREIGN KEY (PTSUserID)
	REFERENCES AspNetUsers (Id)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionAttachments` ADD KEY (`PrescriptionID`);
ALTER TABLE `PrescriptionAttachments` ADD CONSTRAINT Prescription_Attachments
	 FOREIGN KEY (PrescriptionID)
	REFERENCES Prescriptions (PrescriptionID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `Prescriptions` ADD KEY (`BagId`);
ALTER TABLE `Prescriptions` ADD CONSTRAINT Prescription_Bag
	 FOREIGN KEY (BagId)
	REFERENCES Bags (BagID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `Prescriptions` ADD KEY (`BaggedBy`);
ALTER TABLE `Prescriptions` ADD CONSTRAINT Prescription_BaggedByUser
	 FOREIGN KEY (BaggedBy)
	REFERENCES AspNetUsers (Id)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `Prescriptions` ADD KEY (`CancelledBy`);
ALTER TABLE `Prescriptions` ADD CONSTRAINT Prescription_CancelledByUser
	 FOREIGN KEY (CancelledBy)
	REFERENCES AspNetUsers (Id)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `Prescriptions` ADD KEY (`CollectedBy`);
ALTER TABLE `Prescriptions` ADD CONSTRAINT Prescription_CollectedByUser
	 FOREIGN KEY (CollectedBy)
	REFERENCES AspNetUsers (Id)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `Prescriptions` ADD KEY (`CompletedBy`);
ALTER TABLE `Prescriptions` ADD CONSTRAINT Prescription_CompletedByUser
	 FOREIGN KEY (CompletedBy)
	REFERENCES AspNetUsers (Id)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `Prescriptions` ADD KEY (`CurrentWardId`);
ALTER TABLE `Prescriptions` ADD CONSTRAINT Prescription_CurrentWard
	 FOREIGN KEY (CurrentWardId)
	REFERENCES Wards (WardID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `Prescriptions` ADD KEY (`DeliveredBy`);
ALTER TABLE `Prescriptions` ADD CONSTRAINT Prescription_DeliveredByUser
	 FOREIGN KEY (DeliveredBy)
	REFERENCES AspNetUsers (Id)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `Prescriptions` ADD KEY (`DispensaryId`);
ALTER TABLE `Prescriptions` ADD CONSTRAINT Prescription_Dispensary
	 FOREIGN KEY (DispensaryId)
	REFERENCES Dispensaries (DispensaryID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `Events` ADD KEY (`PrescriptionID`);
ALTER TABLE `Events` ADD CONSTRAINT Prescription_Events
	 FOREIGN KEY (PrescriptionID)
	REFERENCES Prescriptions (PrescriptionID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `Prescriptions` ADD KEY (`OriginatingWardId`);
ALTER TABLE `Prescriptions` ADD CONSTRAINT Prescription_OriginatingWard
	 FOREIGN KEY (OriginatingWardId)
	REFERENCES Wards (WardID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `Patients` ADD KEY (`CostCentreID`);
ALTER TABLE `Patients` ADD CONSTRAINT Patient_CostCentre
	 FOREIGN KEY (CostCentreID)
	REFERENCES CostCentres (CostCentreID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `PatientDrugs` ADD KEY (`DrugID`);
ALTER TABLE `PatientDrugs` ADD CONSTRAINT PatientDrug_Drug
	 FOREIGN KEY (DrugID)
	REFERENCES Drugs (DrugID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `PatientDrugs` ADD KEY (`PatientID`);
ALTER TABLE `PatientDrugs` ADD CONSTRAINT PatientDrug_Patient
	 FOREIGN KEY (PatientID)
	REFERENCES Patients (PatientID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `Patients` ADD KEY (`PrescriptionId`);
ALTER TABLE `Patients` ADD CONSTRAINT Patient_Prescription
	 FOREIGN KEY (PrescriptionId)
	REFERENCES Prescriptions (PrescriptionID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionChangeAudits` ADD KEY (`PrescriptionID`);
ALTER TABLE `PrescriptionChangeAudits` ADD CONSTRAINT PrescriptionChangeAudit_Prescription
	 FOREIGN KEY (PrescriptionID)
	REFERENCES Prescriptions (PrescriptionID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionChangeAudits` ADD KEY (`UserID`);
ALTER TABLE `PrescriptionChangeAudits` ADD CONSTRAINT PrescriptionChangeAudit_User
	 FOREIGN KEY (UserID)
	REFERENCES AspNetUsers (Id)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionNotes` ADD KEY (`DrugDispensedID`);
ALTER TABLE `PrescriptionNotes` ADD CONSTRAINT PrescriptionNote_DrugDispensed
	 FOREIGN KEY (DrugDispensedID)
	REFERENCES Drugs (DrugID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionNotes` ADD KEY (`DrugRequestedID`);
ALTER TABLE `PrescriptionNotes` ADD CONSTRAINT PrescriptionNote_DrugRequested
	 FOREIGN KEY (DrugRequestedID)
	REFERENCES Drugs (DrugID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionNotes` ADD KEY (`NoteID`);
ALTER TABLE `PrescriptionNotes` ADD CONSTRAINT PrescriptionNote_Note
	 FOREIGN KEY (NoteID)
	REFERENCES Notes (NoteID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionNotes` ADD KEY (`PrescriptionID`);
ALTER TABLE `PrescriptionNotes` ADD CONSTRAINT PrescriptionNote_Prescription
	 FOREIGN KEY (PrescriptionID)
	REFERENCES Prescriptions (PrescriptionID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionNotes` ADD KEY (`RecordedByID`);
ALTER TABLE `PrescriptionNotes` ADD CONSTRAINT PrescriptionNote_recordedByUser
	 FOREIGN KEY (RecordedByID)
	REFERENCES AspNetUsers (Id)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `PrescriptionNotes` ADD KEY (`SignatureUserID`);
ALTER TABLE `PrescriptionNotes` ADD CONSTRAINT PrescriptionNote_SignatureUser
	 FOREIGN KEY (SignatureUserID)
	REFERENCES AspNetUsers (Id)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `Prescriptions` ADD KEY (`PrescriptionTypeId`);
ALTER TABLE `Prescriptions` ADD CONSTRAINT Prescription_PrescriptionType
	 FOREIGN KEY (PrescriptionTypeId)
	REFERENCES PrescriptionTypes (PrescriptionTypeID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `Prescriptions` ADD KEY (`PrinterId`);
ALTER TABLE `Prescriptions` ADD CONSTRAINT Prescription_Printer
	 FOREIGN KEY (PrinterId)
	REFERENCES Printers (PrinterID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `Prescriptions` ADD KEY (`RequestedBy`);
ALTER TABLE `Prescriptions` ADD CONSTRAINT Prescription_RequestedByUser
	 FOREIGN KEY (RequestedBy)
	REFERENCES AspNetUsers (Id)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `Prescriptions` ADD KEY (`StartedBy`);
ALTER TABLE `Prescriptions` ADD CONSTRAINT Prescription_StartedByUser
	 FOREIGN KEY (StartedBy)
	REFERENCES AspNetUsers (Id)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `Events` ADD KEY (`PTSUserID`);
ALTER TABLE `Events` ADD CONSTRAINT Event_PTSUser
	 FOREIGN KEY (PTSUserID)
	REFERENCES AspNetUsers (Id)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PTSActiveDirectoryToJobRoleMaps` ADD KEY (`JobRoleID`);
ALTER TABLE `PTSActiveDirectoryToJobRoleMaps` ADD CONSTRAINT PTSActiveDirectoryToJobRoleMap_JobRole
	 FOREIGN KEY (JobRoleID)
	REFERENCES JobRoles (JobRoleID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `PTSAPINotes` ADD KEY (`NoteId`);
ALTER TABLE `PTSAPINotes` ADD CONSTRAINT PTSAPINote_Note
	 FOREIGN KEY (NoteId)
	REFERENCES Notes (NoteID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `RegimenItems` ADD KEY (`DrugID`);
ALTER TABLE `RegimenItems` ADD CONSTRAINT RegimenItem_Drug
	 FOREIGN KEY (DrugID)
	REFERENCES Drugs (DrugID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `RegimenItems` ADD KEY (`PrescriptionTypeID`);
ALTER TABLE `RegimenItems` ADD CONSTRAINT RegimenItem_PrescriptionType
	 FOREIGN KEY (PrescriptionTypeID)
	REFERENCES PrescriptionTypes (PrescriptionTypeID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `RegimenItems` ADD KEY (`RegimenID`);
ALTER TABLE `RegimenItems` ADD CONSTRAINT Regimen_RegimenItems
	 FOREIGN KEY (RegimenID)
	REFERENCES Regimens (RegimenID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `ResponsiblePharmacists` ADD KEY (`DispensaryID`);
ALTER TABLE `ResponsiblePharmacists` ADD CONSTRAINT ResponsiblePharmacist_Dispensary
	 FOREIGN KEY (DispensaryID)
	REFERENCES Dispensaries (DispensaryID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `ResponsiblePharmacists` ADD KEY (`PTSUserID`);
ALTER TABLE `ResponsiblePharmacists` ADD CONSTRAINT ResponsiblePharmacist_PTSUser
	 FOREIGN KEY (PTSUserID)
	REFERENCES AspNetUsers (Id)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `AspNetUserRoles` ADD CONSTRAINT IdentityRole_Users
	 FOREIGN KEY (RoleId)
	REFERENCES AspNetRoles (Id)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `WardStockTransactions` ADD KEY (`CDReasonForAmendmentID`);
ALTER TABLE `WardStockTransactions` ADD CONSTRAINT WardStockTransaction_CDReasonForAmendment
	 FOREIGN KEY (CDReasonForAmendmentID)
	REFERENCES CDReasonsForAmendment (CDReasonForAmendmentID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `WardStockTransactions` ADD KEY (`InstigatorID`);
ALTER TABLE `WardStockTransactions` ADD CONSTRAINT WardStockTransaction_Instigator
	 FOREIGN KEY (InstigatorID)
	REFERENCES AspNetUsers (Id)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `WardStockTransactions` ADD KEY (`PrescriptionID`);
ALTER TABLE `WardStockTransactions` ADD CONSTRAINT WardStockTransaction_Prescription
	 FOREIGN KEY (PrescriptionID)
	REFERENCES Prescriptions (PrescriptionID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `WardStockTransactions` ADD KEY (`WardID`);
ALTER TABLE `WardStockTransactions` ADD CONSTRAINT WardStockTransaction_Ward
	 FOREIGN KEY (WardID)
	REFERENCES Wards (WardID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `WardStockTransactions` ADD KEY (`WardStockItemID`);
ALTER TABLE `WardStockTransactions` ADD CONSTRAINT WardStockTransaction_WardStockItem
	 FOREIGN KEY (WardStockItemID)
	REFERENCES WardStockItems (WardStockItemID)
 ON DELETE Cascade ON UPDATE NO ACTION;

ALTER TABLE `WardStockTransactions` ADD KEY (`WitnessID`);
ALTER TABLE `WardStockTransactions` ADD CONSTRAINT WardStockTransaction_Witness
	 FOREIGN KEY (WitnessID)
	REFERENCES AspNetUsers (Id)
 ON DELETE NO ACTION ON UPDATE NO ACTION;

ALTER TABLE `Scanners` ADD CONSTRAINT Scanner_TypeConstraint_From_Device_To_Scanners
	 FOREIGN KEY (DeviceID)
	REFERENCES Devices (DeviceID)
 ON DELETE NO ACTION ON UPDATE NO ACTION;


-- Entity Framework's canonical date functions that MySQL's provider leaves as calls to database functions of these names.
CREATE FUNCTION TruncateTime(d DATETIME) RETURNS DATETIME DETERMINISTIC RETURN DATE(d);
CREATE FUNCTION AddMinutes(d DATETIME, n INT) RETURNS DATETIME DETERMINISTIC RETURN d + INTERVAL n MINUTE;


-- The program's stored procedures, for MariaDB. The program calls them in SQL Server's form ("Name @a, @b", "@count OUT"),
-- which stubs/MySqlCollationFix turns into CALL; arguments a call leaves out arrive as NULL.
DELIMITER $$

-- Whether a date falls in a homepage tab filter's dates: a date, or {TODAY}, {THISWEEK}, {THISMONTH}, {THISYEAR}, {NOW}
-- with an interval (":-30" days, weeks from Monday, months, years, minutes), then an optional end; a lone {TODAY} is that
-- day (a negative interval runs to today), the other tokens run to the end of their own period; all but NOW whole days.
CREATE FUNCTION HomepageTabFilterDate(d DATETIME, vals TEXT) RETURNS BOOLEAN NOT DETERMINISTIC NO SQL
BEGIN
  DECLARE v1 TEXT DEFAULT TRIM(SUBSTRING_INDEX(vals, ',', 1));
  DECLARE v2 TEXT DEFAULT IF(LOCATE(',', vals) > 0, TRIM(SUBSTRING_INDEX(SUBSTRING_INDEX(vals, ',', 2), ',', -1)), NULL);
  DECLARE t1 TEXT DEFAULT IF(LOCATE('{', v1) > 0, REPLACE(REPLACE(SUBSTRING_INDEX(v1, ':', 1), '{', ''), '}', ''), '');
  DECLARE n INT DEFAULT IF(LOCATE(':', v1) > 0, CAST(REPLACE(SUBSTRING_INDEX(v1, ':', -1), '}', '') AS SIGNED), 0);
  DECLARE week1 DATE DEFAULT CURDATE() - INTERVAL WEEKDAY(CURDATE()) DAY;
  DECLARE month1 DATE DEFAULT CURDATE() - INTERVAL DAYOFMONTH(CURDATE()) - 1 DAY;
  DECLARE dFrom, dTo DATETIME;
  IF d IS NULL THEN RETURN FALSE; END IF;
  CASE t1
    WHEN '' THEN SET dFrom = CAST(v1 AS DATETIME);
    WHEN 'TODAY' THEN SET dFrom = CURDATE() + INTERVAL n DAY, v2 = IF(v2 IS NULL AND n < 0, '{TODAY}', v2);
    WHEN 'THISWEEK' THEN SET dFrom = week1 + INTERVAL 7 * n DAY, v2 = IFNULL(v2, '{THISWEEK}');
    WHEN 'THISMONTH' THEN SET dFrom = month1 + INTERVAL n MONTH, v2 = IFNULL(v2, '{THISMONTH}');
    WHEN 'THISYEAR' THEN SET dFrom = MAKEDATE(YEAR(CURDATE()) + n, 1), v2 = IFNULL(v2, '{THISYEAR}');
    WHEN 'NOW' THEN SET dFrom = NOW() + INTERVAL n MINUTE, v2 = IFNULL(v2, '{NOW}');
    ELSE RETURN FALSE;
  END CASE;
  IF v2 IS NULL THEN RETURN DATE(d) = DATE(dFrom); END IF;
  SET n = IF(LOCATE(':', v2) > 0, CAST(REPLACE(SUBSTRING_INDEX(v2, ':', -1), '}', '') AS SIGNED), 0);
  CASE IF(LOCATE('{', v2) > 0, REPLACE(REPLACE(SUBSTRING_INDEX(v2, ':', 1), '{', ''), '}', ''), '')
    WHEN 'TODAY' THEN SET dTo = CURDATE() + INTERVAL n DAY;
    WHEN 'THISWEEK' THEN SET dTo = week1 + INTERVAL 7 * n + 6 DAY;
    WHEN 'THISMONTH' THEN SET dTo = month1 + INTERVAL n + 1 MONTH - INTERVAL 1 DAY;
    WHEN 'THISYEAR' THEN SET dTo = MAKEDATE(YEAR(CURDATE()) + n + 1, 1) - INTERVAL 1 DAY;
    WHEN 'NOW' THEN SET dTo = NOW() + INTERVAL n MINUTE;
    ELSE SET dTo = CAST(v2 AS DATETIME);
  END CASE;
  RETURN IFNULL(IF(t1 = 'NOW', d BETWEEN dFrom AND dTo, d BETWEEN DATE(dFrom) AND DATE(dTo) + INTERVAL 86399 SECOND), FALSE);
END$$

-- Whether a number passes a homepage tab filter's "operator,number" (such as "<,60"); a number alone means at least that.
CREATE FUNCTION HomepageTabFilterCompare(x DOUBLE, vals TEXT) RETURNS BOOLEAN DETERMINISTIC NO SQL
RETURN IFNULL(CASE TRIM(SUBSTRING_INDEX(vals, ',', 1))
  WHEN '<' THEN x < CAST(SUBSTRING_INDEX(vals, ',', -1) AS DOUBLE)
  WHEN '<=' THEN x <= CAST(SUBSTRING_INDEX(vals, ',', -1) AS DOUBLE)
  WHEN '>' THEN x > CAST(SUBSTRING_INDEX(vals, ',', -1) AS DOUBLE)
  WHEN '=' THEN x = CAST(SUBSTRING_INDEX(vals, ',', -1) AS DOUBLE)
  ELSE x >= CAST(SUBSTRING_INDEX(vals, ',', -1) AS DOUBLE) END, FALSE)$$

-- A homepage tab's filters in the temporary table HomepageTabFilterValues, their values read for the user: lists without
-- spaces, {DEFAULT} and [DEFAULTWARDORDISP] as the user's default ward or dispensary, {CURRENT} as the user, and the
-- note types that each kind of recorded note stands for.
CREATE PROCEDURE HomepageTabFilterValues(IN tab INT, IN forUser VARCHAR(128))
BEGIN
  DECLARE defaultWard TEXT DEFAULT IFNULL((SELECT MIN(WardID) FROM UserWards WHERE PTSUserId = forUser AND IsDefault), 0);
  DECLARE defaultDispensary TEXT DEFAULT IFNULL((SELECT MIN(DispensaryID) FROM UserDispensaries WHERE PTSUserId = forUser AND isDefault), 0);
  DROP TEMPORARY TABLE IF EXISTS HomepageTabFilterValues;
  CREATE TEMPORARY TABLE HomepageTabFilterValues AS
  SELECT FilterGroup, FieldToFilter AS Field, Exclude, `Values` AS Raw, REPLACE(`Values`, ' ', '') AS List,
    REPLACE(REPLACE(UPPER(REPLACE(`Values`, ' ', '')), '{DEFAULT}', defaultWard), '[DEFAULTWARDORDISP]', defaultWard) AS Wards,
    REPLACE(REPLACE(UPPER(REPLACE(`Values`, ' ', '')), '{DEFAULT}', defaultDispensary), '[DEFAULTWARDORDISP]', defaultDispensary) AS Dispensaries,
    REPLACE(REPLACE(`Values`, ' ', ''), '{CURRENT}', forUser) AS Users,
    CASE REPLACE(REPLACE(FieldToFilter, 'RecordedDate', ''), 'Recorded', '')
      WHEN 'Error' THEN '3,4,5' WHEN 'Cancellation' THEN '0,5' WHEN 'Suspension' THEN '1,4' WHEN 'SystemNote' THEN '6'
      WHEN 'OtherNote' THEN '2' WHEN 'CollectionNote' THEN '7' WHEN 'DeliveryNote' THEN '8' END AS NoteTypes
  FROM HomepageTabFilters WHERE HomepageTabID = tab;
END$$

-- The prescriptions of a homepage tab that the user sees, in the temporary table HomepageTabRows with the columns the lists
-- read. Dispensary staff see their dispensaries' prescriptions, others their wards'. A tab's filter groups are alternatives;
-- a row belongs to a group when it passes each of the group's filters (one of its values; Exclude turns it round).
CREATE PROCEDURE HomepageTabPrescriptions(IN tab INT, IN forUser VARCHAR(128))
BEGIN
  DECLARE staff BOOLEAN DEFAULT EXISTS (SELECT 1 FROM AspNetUserClaims WHERE UserId = forUser AND ClaimType = 'DISPENSARYSTAFF' AND ClaimValue = 'True');
  DECLARE grouped VARCHAR(50) DEFAULT IFNULL((SELECT CASE UPPER(FieldToSort) WHEN 'DISPENSARYID' THEN 'DispensaryDescription'
      WHEN 'CURRENTWARDID' THEN 'WardDescription' WHEN 'PRESCRIPTIONTYPEID' THEN 'TypeDescription' WHEN 'STATUS' THEN 'Status'
      WHEN 'BAGID' THEN 'BagDescription' WHEN 'ACTIVITYID' THEN 'LastActivity' WHEN 'STARTEDBY' THEN 'StartedByDescription'
      WHEN 'COMPLETEDBY' THEN 'CompletedByDescription' WHEN 'COLLECTEDBY' THEN 'CollectedByDescription'
      WHEN 'DELIVEREDBY' THEN 'DeliveredByDescription' WHEN 'CANCELLEDBY' THEN 'CancelledByDescription' ELSE '' END
    FROM HomepageTabSorts WHERE HomepageTabID = tab AND IsGrouping ORDER BY SortIndex LIMIT 1), '');
  CALL HomepageTabFilterValues(tab, forUser);
  DROP TEMPORARY TABLE IF EXISTS HomepageTabRows;
  CREATE TEMPORARY TABLE HomepageTabRows AS
  SELECT x.*,
    CASE pt.AmberMethod WHEN 0 THEN IF(x.PercentageOfTarget >= 100, 'red', IF(x.PercentageOfTarget > pt.AmberNumber, 'amber', 'green'))
      WHEN 1 THEN IF(IFNULL(x.Completed, NOW()) > x.TargetCompletionTime, 'red', IF(IFNULL(x.Completed, NOW()) > x.TargetCompletionTime - INTERVAL pt.AmberNumber MINUTE, 'amber', 'green'))
      ELSE 'green' END AS RAGStatus,
    CASE pt.AmberMethod WHEN 0 THEN IF(x.PercentageOfDeliveryTarget >= 100, 'red', IF(x.PercentageOfDeliveryTarget > pt.AmberNumber, 'amber', 'green'))
      WHEN 1 THEN IF(x.DeliveryTarget IS NULL, 'green', IF(IFNULL(x.Delivered, NOW()) > x.DeliveryTarget, 'red', IF(IFNULL(x.Delivered, NOW()) > x.DeliveryTarget - INTERVAL pt.AmberNumber MINUTE, 'amber', 'green')))
      ELSE 'green' END AS DeliveryRAGStatus,
    CASE grouped WHEN 'DispensaryDescription' THEN x.DispensaryDescription WHEN 'WardDescription' THEN x.WardDescription
      WHEN 'TypeDescription' THEN x.TypeDescription WHEN 'BagDescription' THEN x.BagDescription WHEN 'LastActivity' THEN x.ActivityText
      WHEN 'Status' THEN ELT(x.Status + 1, 'Pending', 'Incomplete', 'Suspended', 'Complete', 'Waiting For Collection', 'Collected', 'Waiting For Delivery', 'Delivered', 'Cancelled')
      WHEN 'StartedByDescription' THEN CONCAT('Started by ', x.StartedByDescription) WHEN 'CompletedByDescription' THEN CONCAT('Completed by ', x.CompletedByDescription)
      WHEN 'CollectedByDescription' THEN CONCAT('Collected by ', x.CollectedByDescription) WHEN 'DeliveredByDescription' THEN CONCAT('Delivered by ', x.DeliveredByDescription)
      WHEN 'CancelledByDescription' THEN CONCAT('Cancelled by ', x.CancelledByDescription) ELSE '' END AS GroupHeader
  FROM (
    SELECT p.PrescriptionID AS PrescriptionId, p.ParentPrescriptionID, p.PrescriptionTypeId AS TypeId, pt.Description AS TypeDescription, pt.Colour AS TypeColour,
      pt.Abbreviation AS TypeCode, p.CurrentWardId AS WardId, w.Description AS WardDescription, p.OriginatingWardId, p.DispensaryId, d.Description AS DispensaryDescription,
      IFNULL((SELECT GROUP_CONCAT(CONCAT_WS(' ', ELT(a.Title + 1, NULL, 'Ms', 'Miss', 'Mrs', 'Mr', 'Mx', 'Master', NULL, 'Dr'), a.Forename, a.FamilyName, DATE_FORMAT(a.DOB, '%d/%m/%Y'))
        ORDER BY a.PatientID SEPARATOR ',') FROM Patients a WHERE a.PrescriptionId = p.PrescriptionID), '') AS PatientDescription,
      IFNULL((SELECT IFNULL(a.LocalID, a.NationalID) FROM Patients a WHERE a.PrescriptionId = p.PrescriptionID ORDER BY a.PatientID LIMIT 1), '') AS PatientId,
      IFNULL((SELECT Value FROM AppSettings WHERE AppSettingID = 'LOCALID'), '') AS PatientIdDesc,
      IFNULL((SELECT a.Address FROM Patients a WHERE a.PrescriptionId = p.PrescriptionID ORDER BY a.PatientID LIMIT 1), '') AS PatientAddress,
      (SELECT a.FamilyName FROM Patients a WHERE a.PrescriptionId = p.PrescriptionID ORDER BY a.PatientID LIMIT 1) AS FamilyName,
      CAST(IFNULL((SELECT SUM(a.NoOfItems) FROM Patients a WHERE a.PrescriptionId = p.PrescriptionID), 0) AS INT) AS NoOfItems,
      CAST(IF(m.Expired = 0, IF(m.Taken > 0, 100, 0), LEAST(100, GREATEST(0, m.Taken / m.Expired * 100))) AS DOUBLE) AS PercentageOfTarget,
      CAST(IF(p.TargetDeliveryTime IS NULL, 0, IF(m.DeliveryExpired = 0, IF(m.DeliveryTaken > 0, 100, 0), LEAST(100, GREATEST(0, m.DeliveryTaken / m.DeliveryExpired * 100)))) AS DOUBLE) AS PercentageOfDeliveryTarget,
      p.TargetCompletionTime, IFNULL(p.TargetDeliveryTime, p.TargetCompletionTime) AS TargetDeliveryTime, p.TargetDeliveryTime AS DeliveryTarget, p.Status,
      IF(e.EventID IS NULL, '', CONCAT(IF(e.IsWaiting, 'Waiting for ', ''), ea.Description, ' recorded at ', DATE_FORMAT(e.Started, '%H:%i'))) AS LastActivity,
      IF(e.EventID IS NULL, '', CONCAT(IF(e.IsWaiting, 'Waiting for ', ''), ea.Description)) AS ActivityText, e.ActivityID AS ActivityId, e.IsWaiting AS ActivityWaiting,
      ea.Colour AS LastActivityColour, e.Started AS LastActivityStart,
      (SELECT MAX(Started) FROM Events WHERE PrescriptionID = p.PrescriptionID AND NOT IsWaiting) AS LastNonWaitingActivityStart,
      grouped AS GroupingProperty, p.PrinterId, p.Requested, p.Started, p.Completed, p.Collected, p.Delivered, p.Cancelled,
      IF(p.Status = 2, (SELECT MAX(n.DateRecorded) FROM PrescriptionNotes n JOIN Notes nt ON nt.NoteID = n.NoteID WHERE n.PrescriptionID = p.PrescriptionID AND nt.NoteType IN (1, 4)), NULL) AS Suspended,
      p.RepeatDate, p.Bagged, p.BagId, IFNULL(b.Description, '') AS BagDescription,
      IFNULL((SELECT GROUP_CONCAT(DISTINCT CONCAT('<i data-toggle=''tooltip'' class=''fa ', n.Icon, ''' style=''color:#', IFNULL(n.IconColour, ''), '''></i>&nbsp;') SEPARATOR '')
        FROM PrescriptionNotes n WHERE n.PrescriptionID = p.PrescriptionID AND n.Icon <> ''), '') AS NoteIcons,
      IF(IFNULL(p.TicketNumber, 0) = 0, '', IF(LOCATE('#', d.TicketNumberFormat) > 0, REPLACE(d.TicketNumberFormat, '#', p.TicketNumber), CONCAT(d.TicketNumberFormat, p.TicketNumber))) AS TicketNumber,
      p.TicketNumber AS TicketNumberValue, pt.RecordCollection AS RequiresCollection, pt.RecordDelivery AS RequiresDelivery,
      p.RequestedBy, p.StartedBy, p.CompletedBy, p.CollectedBy, p.DeliveredBy, p.CancelledBy,
      IF(staff, IFNULL((SELECT Name FROM AspNetUsers WHERE Id = p.RequestedBy), ''), '') AS RequestedByDescription,
      IF(staff, IFNULL((SELECT Name FROM AspNetUsers WHERE Id = p.StartedBy), ''), '') AS StartedByDescription,
      IF(staff, IFNULL((SELECT Name FROM AspNetUsers WHERE Id = p.CompletedBy), ''), '') AS CompletedByDescription,
      IF(staff, IFNULL((SELECT Name FROM AspNetUsers WHERE Id = p.CollectedBy), ''), '') AS CollectedByDescription,
      IF(staff, IFNULL((SELECT Name FROM AspNetUsers WHERE Id = p.DeliveredBy), ''), '') AS DeliveredByDescription,
      IF(staff, IFNULL((SELECT Name FROM AspNetUsers WHERE Id = p.CancelledBy), ''), '') AS CancelledByDescription,
      IF(staff, IFNULL((SELECT Name FROM AspNetUsers WHERE Id = p.BaggedBy), ''), '') AS BaggedByDescription,
      IF(m.Flagged, d.CollectionStatusFlagged, IF(p.Status IN (3, 4), d.CollectionStatusReady, d.CollectionStatusIncomplete)) AS CollectionStatusText,
      m.Flagged, pt.ShowDoseUnits AS ShowDoses, p.RepeatDate IS NOT NULL AS IsRedispense, FALSE AS IsFitNote,
      IF(EXISTS (SELECT 1 FROM PrescriptionAttachments WHERE PrescriptionID = p.PrescriptionID), '<i class=''fa fa-paperclip''></i>', '') AS AttachmentsIcon
    FROM Prescriptions p
    JOIN (SELECT q.PrescriptionID,
        IF(q.Status = 0 AND q.ParentPrescriptionID IS NOT NULL, TIMESTAMPDIFF(MINUTE, q.Created, q.Requested), TIMESTAMPDIFF(MINUTE, IFNULL(q.Started, q.Requested), q.TargetCompletionTime)) AS Expired,
        TIMESTAMPDIFF(MINUTE, IF(q.Status = 0 AND q.ParentPrescriptionID IS NOT NULL, q.Created, IFNULL(q.Started, q.Requested)), IFNULL(q.Completed, NOW())) AS Taken,
        TIMESTAMPDIFF(MINUTE, IFNULL(q.Started, q.Requested), q.TargetDeliveryTime) AS DeliveryExpired,
        TIMESTAMPDIFF(MINUTE, IFNULL(q.Started, q.Requested), IFNULL(q.Delivered, NOW())) AS DeliveryTaken,
        EXISTS (SELECT 1 FROM PrescriptionNotes WHERE PrescriptionID = q.PrescriptionID AND FlagPatient <> 0) AS Flagged
      FROM Prescriptions q) m ON m.PrescriptionID = p.PrescriptionID
    JOIN PrescriptionTypes pt ON pt.PrescriptionTypeID = p.PrescriptionTypeId
    JOIN Wards w ON w.WardID = p.CurrentWardId
    JOIN Dispensaries d ON d.DispensaryID = p.DispensaryId
    LEFT JOIN Bags b ON b.BagID = p.BagId
    LEFT JOIN Events e ON e.EventID = (SELECT EventID FROM Events WHERE PrescriptionID = p.PrescriptionID ORDER BY Started DESC, EventID DESC LIMIT 1)
    LEFT JOIN Activities ea ON ea.ActivityID = e.ActivityID
    WHERE forUser LIKE 'TEMPLATE%' OR IF(staff, p.DispensaryId IN (SELECT DispensaryID FROM UserDispensaries WHERE PTSUserId = forUser),
      p.CurrentWardId IN (SELECT WardID FROM UserWards WHERE PTSUserId = forUser))) x
  JOIN PrescriptionTypes pt ON pt.PrescriptionTypeID = x.TypeId;

  DELETE FROM HomepageTabRows WHERE EXISTS (SELECT 1 FROM HomepageTabFilters WHERE HomepageTabID = tab) AND NOT EXISTS (SELECT 1 FROM HomepageTabFilters g WHERE g.HomepageTabID = tab AND NOT EXISTS (
    SELECT 1 FROM HomepageTabFilterValues f WHERE f.FilterGroup = g.FilterGroup AND SIGN(IFNULL(CASE
      WHEN f.Field = 'Status' THEN FIND_IN_SET(HomepageTabRows.Status, f.List)
      WHEN f.Field = 'RAGStatus' THEN FIND_IN_SET(HomepageTabRows.RAGStatus, LOWER(f.List))
      WHEN f.Field = 'PrescriptionId' THEN FIND_IN_SET(HomepageTabRows.PrescriptionId, f.List)
      WHEN f.Field = 'TicketNumber' THEN FIND_IN_SET(HomepageTabRows.TicketNumberValue, f.List) OR FIND_IN_SET(HomepageTabRows.TicketNumber, f.List)
      WHEN f.Field = 'BagId' THEN FIND_IN_SET(HomepageTabRows.BagId, f.List)
      WHEN f.Field = 'PrinterId' THEN FIND_IN_SET(HomepageTabRows.PrinterId, f.List)
      WHEN f.Field = 'PrescriptionTypeId' THEN FIND_IN_SET(HomepageTabRows.TypeId, f.List)
      WHEN f.Field = 'OriginatingWardId' THEN FIND_IN_SET(HomepageTabRows.OriginatingWardId, f.Wards)
      WHEN f.Field IN ('CurrentWardId', 'WardId') THEN FIND_IN_SET(HomepageTabRows.WardId, f.Wards)
      WHEN f.Field = 'CurrentWardGroupId' THEN EXISTS (SELECT 1 FROM WardGroupWards WHERE Ward_WardID = HomepageTabRows.WardId AND FIND_IN_SET(WardGroup_WardGroupID, f.List))
      WHEN f.Field = 'DispensaryId' THEN FIND_IN_SET(HomepageTabRows.DispensaryId, f.Dispensaries)
      WHEN f.Field = 'PTSUserId' THEN FIND_IN_SET(HomepageTabRows.RequestedBy, f.Users)
      WHEN f.Field = 'StartedBy' THEN FIND_IN_SET(HomepageTabRows.StartedBy, f.Users)
      WHEN f.Field = 'CompletedBy' THEN FIND_IN_SET(HomepageTabRows.CompletedBy, f.Users)
      WHEN f.Field = 'CollectedBy' THEN FIND_IN_SET(HomepageTabRows.CollectedBy, f.Users)
      WHEN f.Field = 'DeliveredBy' THEN FIND_IN_SET(HomepageTabRows.DeliveredBy, f.Users)
      WHEN f.Field = 'CancelledBy' THEN FIND_IN_SET(HomepageTabRows.CancelledBy, f.Users)
      WHEN f.Field = 'ActivityId' THEN FIND_IN_SET(CONCAT(HomepageTabRows.ActivityId, IF(HomepageTabRows.ActivityWaiting, ':1', '')), REPLACE(CONCAT(f.List, ','), ':0,', ','))
      WHEN f.Field IN ('NoteId', 'ErrorId', 'SuspensionId', 'CancellationId', 'SystemNoteId', 'CollectionId', 'DeliveryId') THEN
        EXISTS (SELECT 1 FROM PrescriptionNotes WHERE PrescriptionID = HomepageTabRows.PrescriptionId AND FIND_IN_SET(NoteID, f.List))
      WHEN f.Field LIKE '%RecordedDate' THEN EXISTS (SELECT 1 FROM PrescriptionNotes n JOIN Notes nt ON nt.NoteID = n.NoteID
        WHERE n.PrescriptionID = HomepageTabRows.PrescriptionId AND FIND_IN_SET(nt.NoteType, f.NoteTypes) AND HomepageTabFilterDate(n.DateRecorded, f.List))
      WHEN f.Field LIKE '%Recorded' THEN (f.List = '1') = EXISTS (SELECT 1 FROM PrescriptionNotes n JOIN Notes nt ON nt.NoteID = n.NoteID
        WHERE n.PrescriptionID = HomepageTabRows.PrescriptionId AND FIND_IN_SET(nt.NoteType, f.NoteTypes))
      WHEN f.Field = 'NoteText' THEN EXISTS (SELECT 1 FROM PrescriptionNotes WHERE PrescriptionID = HomepageTabRows.PrescriptionId AND Text LIKE CONCAT('%', f.Raw, '%'))
      WHEN f.Field = 'Requested' THEN HomepageTabFilterDate(HomepageTabRows.Requested, f.List)
      WHEN f.Field = 'Started' THEN HomepageTabFilterDate(HomepageTabRows.Started, f.List)
      WHEN f.Field = 'Completed' THEN HomepageTabFilterDate(HomepageTabRows.Completed, f.List)
      WHEN f.Field = 'Collected' THEN HomepageTabFilterDate(HomepageTabRows.Collected, f.List)
      WHEN f.Field = 'Delivered' THEN HomepageTabFilterDate(HomepageTabRows.Delivered, f.List)
      WHEN f.Field = 'Cancelled' THEN HomepageTabFilterDate(HomepageTabRows.Cancelled, f.List)
      WHEN f.Field = 'Bagged' THEN HomepageTabFilterDate(HomepageTabRows.Bagged, f.List)
      WHEN f.Field = 'TargetCompletionTime' THEN HomepageTabFilterDate(HomepageTabRows.TargetCompletionTime, f.List)
      WHEN f.Field = 'TargetDeliveryTime' THEN HomepageTabFilterDate(HomepageTabRows.DeliveryTarget, f.List)
      WHEN f.Field = 'RepeatDate' THEN HomepageTabFilterDate(HomepageTabRows.RepeatDate, f.List)
      WHEN f.Field = 'PercentOfTarget' THEN HomepageTabFilterCompare(HomepageTabRows.PercentageOfTarget, f.List)
      WHEN f.Field = 'PercentOfDeliveryTarget' THEN HomepageTabFilterCompare(HomepageTabRows.PercentageOfDeliveryTarget, f.List)
      WHEN f.Field = 'DurationReqestedToStart' THEN HomepageTabFilterCompare(TIMESTAMPDIFF(MINUTE, HomepageTabRows.Requested, HomepageTabRows.Started), f.List)
      WHEN f.Field = 'DurationStartToCompletion' THEN HomepageTabFilterCompare(TIMESTAMPDIFF(MINUTE, HomepageTabRows.Started, HomepageTabRows.Completed), f.List)
      WHEN f.Field = 'DurationCompletionToCollection' THEN HomepageTabFilterCompare(TIMESTAMPDIFF(MINUTE, HomepageTabRows.Completed, HomepageTabRows.Collected), f.List)
      WHEN f.Field = 'DurationCollectionToDelivery' THEN HomepageTabFilterCompare(TIMESTAMPDIFF(MINUTE, HomepageTabRows.Collected, HomepageTabRows.Delivered), f.List)
      WHEN f.Field = 'SuspendDuration' THEN HomepageTabFilterCompare(TIMESTAMPDIFF(MINUTE, HomepageTabRows.Suspended, NOW()), f.List)
      WHEN f.Field IN ('PatientID', 'PatientLocalId', 'PatientNationalId') THEN EXISTS (SELECT 1 FROM Patients WHERE PrescriptionId = HomepageTabRows.PrescriptionId
        AND (f.Field <> 'PatientNationalId' AND FIND_IN_SET(LocalID, f.List) OR f.Field <> 'PatientLocalId' AND FIND_IN_SET(NationalID, f.List)))
      WHEN f.Field = 'PatientName' THEN EXISTS (SELECT 1 FROM Patients WHERE PrescriptionId = HomepageTabRows.PrescriptionId AND CONCAT_WS(' ', Forename, FamilyName) LIKE CONCAT('%', f.Raw, '%'))
      WHEN f.Field = 'PatientFamilyName' THEN EXISTS (SELECT 1 FROM Patients WHERE PrescriptionId = HomepageTabRows.PrescriptionId AND FamilyName LIKE CONCAT('%', f.Raw, '%'))
      WHEN f.Field = 'DrugId' THEN EXISTS (SELECT 1 FROM Patients a JOIN PatientDrugs pd ON pd.PatientID = a.PatientID WHERE a.PrescriptionId = HomepageTabRows.PrescriptionId AND FIND_IN_SET(pd.DrugID, f.List))
    ELSE -1 END, 0)) NOT IN (-1, IF(f.Exclude, 0, 1))));
END$$

-- A homepage tab's prescriptions for the user, ordered by the tab's sorts (after its first grouping the rows carry its
-- name as GroupingProperty), at most topn of them, the page asked for; or with CountOnly only their number, in total.
CREATE PROCEDURE GetPrescriptionsForHomepageTab(IN tab INT, IN forUser VARCHAR(128), IN countOnly BOOLEAN, IN topn INT, IN forceUpdate BOOLEAN,
  IN pageNo INT, IN pageSize INT, IN isReport BOOLEAN, OUT total INT)
BEGIN
  CALL HomepageTabPrescriptions(tab, forUser);
  SET total = LEAST((SELECT COUNT(*) FROM HomepageTabRows), IFNULL(topn, 1000));
  IF NOT IFNULL(countOnly, FALSE) THEN
    SET @pts_rows = CONCAT('SELECT * FROM HomepageTabRows ORDER BY ', IFNULL((SELECT CONCAT(GROUP_CONCAT(CONCAT('`', c.Col, '` ', IF(c.SortDirection = 'ASC', 'ASC', 'DESC'))
        ORDER BY c.SortIndex SEPARATOR ', '), ', ') FROM (SELECT SortIndex, SortDirection, CASE UPPER(FieldToSort)
        WHEN 'ACTIVITYID' THEN 'ActivityText' WHEN 'TICKETNUMBER' THEN 'TicketNumberValue' WHEN 'REQUESTED' THEN 'Requested' WHEN 'STARTED' THEN 'Started'
        WHEN 'COMPLETED' THEN 'Completed' WHEN 'COLLECTED' THEN 'Collected' WHEN 'DELIVERED' THEN 'Delivered' WHEN 'CANCELLED' THEN 'Cancelled'
        WHEN 'BAGGED' THEN 'Bagged' WHEN 'TARGETCOMPLETIONTIME' THEN 'TargetCompletionTime' WHEN 'TARGETDELIVERYTIME' THEN 'DeliveryTarget'
        WHEN 'REPEATDATE' THEN 'RepeatDate' WHEN 'BAGID' THEN 'BagDescription' WHEN 'DISPENSARYID' THEN 'DispensaryDescription' WHEN 'PRINTERID' THEN 'PrinterId'
        WHEN 'CURRENTWARDID' THEN 'WardDescription' WHEN 'PRESCRIPTIONTYPEID' THEN 'TypeDescription' WHEN 'PTSUSERID' THEN 'RequestedByDescription'
        WHEN 'PERCENTOFTARGET' THEN 'PercentageOfTarget' WHEN 'PERCENTOFDELIVERYTARGET' THEN 'PercentageOfDeliveryTarget' WHEN 'STATUS' THEN 'Status'
        WHEN 'RAGSTATUS' THEN 'RAGStatus' WHEN 'STARTEDBY' THEN 'StartedByDescription' WHEN 'COMPLETEDBY' THEN 'CompletedByDescription'
        WHEN 'COLLECTEDBY' THEN 'CollectedByDescription' WHEN 'DELIVEREDBY' THEN 'DeliveredByDescription' WHEN 'CANCELLEDBY' THEN 'CancelledByDescription'
        WHEN 'PATIENTFAMILYNAME' THEN 'FamilyName' END AS Col FROM HomepageTabSorts WHERE HomepageTabID = tab) c WHERE c.Col IS NOT NULL), ''),
      'Requested, PrescriptionId LIMIT ?, ?');
    PREPARE pts_rows FROM @pts_rows;
    EXECUTE pts_rows USING (GREATEST(IFNULL(pageNo, 1), 1) - 1) * IFNULL(pageSize, 50), GREATEST(0, LEAST(IFNULL(pageSize, 50), total - (GREATEST(IFNULL(pageNo, 1), 1) - 1) * IFNULL(pageSize, 50)));
    DEALLOCATE PREPARE pts_rows;
  END IF;
  DROP TEMPORARY TABLE HomepageTabRows;
END$$

-- The average wait (start to completion) of the prescriptions of a tab's group started today and completed (in the last
-- hour when lastHourOnly).
CREATE PROCEDURE GetAverageWaitForHomepageTabHeader(IN tab INT, IN groupText VARCHAR(500), IN lastHourOnly BOOLEAN, IN forUser VARCHAR(128))
BEGIN
  CALL HomepageTabPrescriptions(tab, forUser);
  SELECT SEC_TO_TIME(IFNULL(ROUND(AVG(TIMESTAMPDIFF(SECOND, Started, Completed))), 0)) AS AverageWait FROM HomepageTabRows
  WHERE GroupHeader = IFNULL(groupText, '') AND Started >= CURDATE() AND Completed IS NOT NULL AND (NOT lastHourOnly OR Completed > NOW() - INTERVAL 1 HOUR);
  DROP TEMPORARY TABLE HomepageTabRows;
END$$

-- The run sheet of a tab's prescriptions waiting for delivery, by ward and patient.
CREATE PROCEDURE GetDeliveryManifest(IN tab INT, IN forUser VARCHAR(128))
BEGIN
  CALL HomepageTabPrescriptions(tab, forUser);
  SELECT TicketNumber AS Ticket, PrescriptionId AS Prescription, PatientDescription AS Patient, PatientAddress AS Address, WardDescription AS Ward,
    TypeDescription AS Type, NoOfItems AS Items, DATE_FORMAT(Collected, '%d/%m/%Y %H:%i') AS Collected
  FROM HomepageTabRows WHERE Status = 6 ORDER BY WardDescription, PatientDescription, PrescriptionId;
  DROP TEMPORARY TABLE HomepageTabRows;
END$$

-- The activities recorded by each user on a tab's events (of the user's dispensaries, or wards, prescriptions; or by the
-- user's dispensaries' staff) with their count and time; or with CountOnly the number of events, in total.
CREATE PROCEDURE GetEventsForHomepageTab(IN tab INT, IN forUser VARCHAR(128), IN countOnly BOOLEAN, IN topn INT, OUT total INT)
BEGIN
  DECLARE staff BOOLEAN DEFAULT EXISTS (SELECT 1 FROM AspNetUserClaims WHERE UserId = forUser AND ClaimType = 'DISPENSARYSTAFF' AND ClaimValue = 'True');
  CALL HomepageTabFilterValues(tab, forUser);
  DROP TEMPORARY TABLE IF EXISTS HomepageTabEvents;
  CREATE TEMPORARY TABLE HomepageTabEvents AS
  SELECT e.EventID, e.ActivityID, e.Started, e.Ended, e.PTSUserID, u.Name AS PTSUserName, u.JobRoleID, p.DispensaryId, p.CurrentWardId, p.PrescriptionTypeId, p.Status
  FROM Events e JOIN AspNetUsers u ON u.Id = e.PTSUserID LEFT JOIN Prescriptions p ON p.PrescriptionID = e.PrescriptionID
  WHERE forUser LIKE 'TEMPLATE%' OR IF(staff, p.DispensaryId IN (SELECT DispensaryID FROM UserDispensaries WHERE PTSUserId = forUser)
      OR p.PrescriptionID IS NULL AND EXISTS (SELECT 1 FROM UserDispensaries a JOIN UserDispensaries b ON b.DispensaryID = a.DispensaryID WHERE a.PTSUserId = forUser AND b.PTSUserId = e.PTSUserID),
    p.CurrentWardId IN (SELECT WardID FROM UserWards WHERE PTSUserId = forUser));
  DELETE FROM HomepageTabEvents WHERE EXISTS (SELECT 1 FROM HomepageTabFilters WHERE HomepageTabID = tab) AND NOT EXISTS (SELECT 1 FROM HomepageTabFilters g WHERE g.HomepageTabID = tab AND NOT EXISTS (
    SELECT 1 FROM HomepageTabFilterValues f WHERE f.FilterGroup = g.FilterGroup AND SIGN(IFNULL(CASE
      WHEN f.Field = 'ActivityId' THEN FIND_IN_SET(HomepageTabEvents.ActivityID, REPLACE(REPLACE(f.List, ':1', ''), ':0', ''))
      WHEN f.Field = 'Started' THEN HomepageTabFilterDate(HomepageTabEvents.Started, f.List)
      WHEN f.Field = 'PTSUserId' THEN FIND_IN_SET(HomepageTabEvents.PTSUserID, f.Users)
      WHEN f.Field = 'PTSUserDispensaryId' THEN EXISTS (SELECT 1 FROM UserDispensaries WHERE PTSUserId = HomepageTabEvents.PTSUserID AND FIND_IN_SET(DispensaryID, f.Dispensaries))
      WHEN f.Field IN ('PTSUserJobRoleId', 'JobRoleIdUI') THEN FIND_IN_SET(HomepageTabEvents.JobRoleID, f.List)
      WHEN f.Field = 'DispensaryId' THEN FIND_IN_SET(HomepageTabEvents.DispensaryId, f.Dispensaries)
      WHEN f.Field IN ('CurrentWardId', 'WardId') THEN FIND_IN_SET(HomepageTabEvents.CurrentWardId, f.Wards)
      WHEN f.Field = 'PrescriptionTypeId' THEN FIND_IN_SET(HomepageTabEvents.PrescriptionTypeId, f.List)
      WHEN f.Field = 'Status' THEN FIND_IN_SET(HomepageTabEvents.Status, f.List)
    ELSE -1 END, 0)) NOT IN (-1, IF(f.Exclude, 0, 1))));
  SET total = (SELECT COUNT(*) FROM HomepageTabEvents);
  IF NOT IFNULL(countOnly, FALSE) THEN
    SELECT PTSUserName, CAST(COUNT(*) AS INT) AS NoOfActivities,
      CONCAT(LPAD(SUM(TIMESTAMPDIFF(SECOND, Started, IFNULL(Ended, Started))) DIV 3600, 2, '0'), ':', LPAD(SUM(TIMESTAMPDIFF(SECOND, Started, IFNULL(Ended, Started))) MOD 3600 DIV 60, 2, '0')) AS TotalHHMMDuration
    FROM HomepageTabEvents GROUP BY PTSUserID, PTSUserName ORDER BY PTSUserName;
  END IF;
  DROP TEMPORARY TABLE HomepageTabEvents;
END$$

-- A tab's ward stock (CD register) transactions of the user's wards and dispensaries, latest first; or with CountOnly
-- their number, in total.
CREATE PROCEDURE GetTransactionsForHomepageTab(IN tab INT, IN forUser VARCHAR(128), IN countOnly BOOLEAN, OUT total INT)
BEGIN
  DECLARE staff BOOLEAN DEFAULT EXISTS (SELECT 1 FROM AspNetUserClaims WHERE UserId = forUser AND ClaimType = 'DISPENSARYSTAFF' AND ClaimValue = 'True');
  CALL HomepageTabFilterValues(tab, forUser);
  DROP TEMPORARY TABLE IF EXISTS HomepageTabTransactions;
  CREATE TEMPORARY TABLE HomepageTabTransactions AS
  SELECT t.WardStockTransactionID AS TransactionID, t.TransactionType AS Type, CAST(NULL AS CHAR) AS TypeDescription, CAST(NULL AS CHAR) AS GroupedTypeDescription,
    CAST(NULL AS CHAR) AS GroupedTypeColour, t.RequisitionNumber, t.TransactionDate, t.InstigatorID, ins.Name AS InstigatorName, t.WitnessID, wit.Name AS WitnessName,
    i.DrugID, dr.Description AS DrugDescription, i.WardID, w.Description AS WardDescription, i.DispensaryID, d.Description AS DispensaryDescription,
    IFNULL(IFNULL(t.NoOfStockDoses, t.NoOfPatientDoses), IFNULL(t.NoOfTTODoses, 0)) AS NoOfDoses, dr.DoseUnits AS DoseUnitDescription, t.PatientName,
    t.WardID AS ToWardID, tw.Description AS ToWardDescription, r.Description AS ReasonForAmendmentDescription, t.PatientID, t.Supplier, t.PrescriptionID
  FROM WardStockTransactions t JOIN WardStockItems i ON i.WardStockItemID = t.WardStockItemID JOIN Drugs dr ON dr.DrugID = i.DrugID
    LEFT JOIN Wards w ON w.WardID = i.WardID LEFT JOIN Dispensaries d ON d.DispensaryID = i.DispensaryID LEFT JOIN Wards tw ON tw.WardID = t.WardID
    LEFT JOIN AspNetUsers ins ON ins.Id = t.InstigatorID LEFT JOIN AspNetUsers wit ON wit.Id = t.WitnessID
    LEFT JOIN CDReasonsForAmendment r ON r.CDReasonForAmendmentID = t.CDReasonForAmendmentID
  WHERE forUser LIKE 'TEMPLATE%' OR i.DispensaryID IN (SELECT DispensaryID FROM UserDispensaries WHERE PTSUserId = forUser)
    OR IF(staff, i.WardID IN (SELECT wd.WardID FROM WardDispensaries wd JOIN UserDispensaries ud ON ud.DispensaryID = wd.DispensaryID WHERE ud.PTSUserId = forUser),
      i.WardID IN (SELECT WardID FROM UserWards WHERE PTSUserId = forUser));
  DELETE FROM HomepageTabTransactions WHERE EXISTS (SELECT 1 FROM HomepageTabFilters WHERE HomepageTabID = tab) AND NOT EXISTS (SELECT 1 FROM HomepageTabFilters g WHERE g.HomepageTabID = tab AND NOT EXISTS (
    SELECT 1 FROM HomepageTabFilterValues f WHERE f.FilterGroup = g.FilterGroup AND SIGN(IFNULL(CASE
      WHEN f.Field = 'TransactionDate' THEN HomepageTabFilterDate(HomepageTabTransactions.TransactionDate, f.List)
      WHEN f.Field = 'RequisitionNumber' THEN FIND_IN_SET(HomepageTabTransactions.RequisitionNumber, f.List)
      WHEN f.Field = 'PatientId' THEN FIND_IN_SET(HomepageTabTransactions.PatientID, f.List)
      WHEN f.Field = 'PatientName' THEN HomepageTabTransactions.PatientName LIKE CONCAT('%', f.Raw, '%')
      WHEN f.Field = 'Supplier' THEN HomepageTabTransactions.Supplier LIKE CONCAT('%', f.Raw, '%')
      WHEN f.Field = 'PrescriptionID' THEN FIND_IN_SET(HomepageTabTransactions.PrescriptionID, f.List)
      WHEN f.Field = 'TransactionType' THEN FIND_IN_SET(HomepageTabTransactions.Type, f.List)
      WHEN f.Field = 'InstigatorID' THEN FIND_IN_SET(HomepageTabTransactions.InstigatorID, f.Users)
      WHEN f.Field = 'WitnessID' THEN FIND_IN_SET(HomepageTabTransactions.WitnessID, f.Users)
      WHEN f.Field = 'WardId' THEN FIND_IN_SET(HomepageTabTransactions.WardID, f.Wards)
      WHEN f.Field = 'DispensaryId' THEN FIND_IN_SET(HomepageTabTransactions.DispensaryID, f.Dispensaries)
      WHEN f.Field = 'DrugId' THEN FIND_IN_SET(HomepageTabTransactions.DrugID, f.List)
    ELSE -1 END, 0)) NOT IN (-1, IF(f.Exclude, 0, 1))));
  SET total = (SELECT COUNT(*) FROM HomepageTabTransactions);
  IF NOT IFNULL(countOnly, FALSE) THEN
    SELECT * FROM HomepageTabTransactions ORDER BY TransactionDate DESC, TransactionID DESC;
  END IF;
  DROP TEMPORARY TABLE HomepageTabTransactions;
END$$

-- What the user's dispensaries' prescriptions wait for: per activity, the prescriptions whose open event waits for it
-- and their items; red when one of them is past its target completion.
CREATE PROCEDURE GetItemsWaitingMessage(IN forUser VARCHAR(128))
BEGIN
  SELECT a.Description AS activity, CAST(COUNT(DISTINCT p.PrescriptionID) AS INT) AS NoOfPres,
    CAST(IFNULL(SUM((SELECT SUM(NoOfItems) FROM Patients WHERE PrescriptionId = p.PrescriptionID)), 0) AS INT) AS NoOfItems,
    IF(MAX(NOW() > p.TargetCompletionTime), 'red', 'green') AS RAG
  FROM Events e JOIN Activities a ON a.ActivityID = e.ActivityID JOIN Prescriptions p ON p.PrescriptionID = e.PrescriptionID
  WHERE e.IsWaiting AND e.Ended IS NULL AND p.Status IN (0, 1) AND p.DispensaryId IN (SELECT DispensaryID FROM UserDispensaries WHERE PTSUserId = forUser)
  GROUP BY a.ActivityID, a.Description, a.ChartOrder ORDER BY a.ChartOrder, a.Description;
END$$

-- Archives the events of finished prescriptions (completed or later; one prescription, or all with 0): the events still
-- open end when the prescription was finished.
CREATE PROCEDURE ArchiveEvents(IN prescription INT)
BEGIN
  UPDATE Events e JOIN Prescriptions p ON p.PrescriptionID = e.PrescriptionID
  SET e.Ended = GREATEST(e.Started, IFNULL(IFNULL(p.Completed, p.Cancelled), NOW()))
  WHERE e.Ended IS NULL AND p.Status >= 3 AND (IFNULL(prescription, 0) = 0 OR p.PrescriptionID = prescription);
END$$

DELIMITER ;
