-- Starting data for an empty PTS database: settings, one administrator (user name admin,
-- password Admin#2026), the job-role template users TEMPLATE<jobRoleId>, one dispensary, two
-- wards, a prescription type and a regimen type with their scanning sequences, one regimen, the
-- base activities and notes, and the homepage tabs. No licence keys. The patient look-up makes up
-- patients (DEMO); its queries read the PAS stand-in (stubs/PAS/pas.sql) when PASDSNS is set to
-- Driver={MariaDB Unicode};Server=127.0.0.1;Port=3306;Database=JAC;User=pas;Password=pas
SET NAMES utf8mb4;

INSERT INTO AppSettings (AppSettingID, Name, Value, Description) VALUES
('SECMODE','Security mode','P','P = user name and password; W, AD, MAD, M = Windows logons'),
('ALLOWREG','Allow registration','True',NULL),
('VERBOSELOG','Verbose logging','False',NULL),
('COMPANY','Company','Demo Hospital Pharmacy',NULL),
('SUPPORTID','Support ID','1234',NULL),
('ADCONTEXT','Active Directory context','MACHINE',NULL),
('PWDREUSE','Password reuse','False',NULL),
('PWDEXPIRY','Password expiry days','0',NULL),
('URL','Site address','http://127.0.0.1:8080/',NULL),
('PATIDDAYS','Patient ID look-back days','30',NULL),
('CDPATID','CD register patient ID','LOCAL',NULL),
('CDNEWROLE','CD user job role','3',NULL),
('CDSOPURL','CD procedure address','http://127.0.0.1:8080/Content/cdsop.html',NULL),
('NATIONALID','National ID name','NHS Number',NULL),
('LOCALID','Local ID name','Hospital Number',NULL),
('PASDSNS','Patient administration system','DEMO','NONE, DEMO, HL7,host;port,... or ODBC connection strings'),
('NATIDF','National ID format','{PATIENTID}',NULL),
('LOCALIDF','Local ID format','{PATIENTID}',NULL),
('NATIDQRY','National ID query','SELECT b.nhs_no AS NationalID, h.lnkphn AS LocalID, b.forenames AS Forename, b.surname AS FamilyName, b.dob AS DOB, CASE b.sex WHEN ''M'' THEN 1 WHEN ''F'' THEN 2 ELSE 0 END AS Gender, CASE b.title WHEN ''MS'' THEN 1 WHEN ''MISS'' THEN 2 WHEN ''MRS'' THEN 3 WHEN ''MR'' THEN 4 WHEN ''DR'' THEN 8 ELSE 0 END AS Title, b.address AS Address, b.mobile AS Mobile, b.email AS EMail, IFNULL(w.code, '''') AS WardID FROM JAC.patient_basic b JOIN JAC.patient_hospital_no h ON h.lnkpid = b.lnkpid LEFT JOIN JAC_Super.x_active_inpatients a ON a.lnkpid = b.lnkpid LEFT JOIN JAC.ward w ON w.lnklrb = a.lnklrb WHERE b.nhs_no = {PATIENTID} ORDER BY h.lnkphn',NULL),
('LOCALIDQRY','Local ID query','SELECT b.nhs_no AS NationalID, h.lnkphn AS LocalID, b.forenames AS Forename, b.surname AS FamilyName, b.dob AS DOB, CASE b.sex WHEN ''M'' THEN 1 WHEN ''F'' THEN 2 ELSE 0 END AS Gender, CASE b.title WHEN ''MS'' THEN 1 WHEN ''MISS'' THEN 2 WHEN ''MRS'' THEN 3 WHEN ''MR'' THEN 4 WHEN ''DR'' THEN 8 ELSE 0 END AS Title, b.address AS Address, b.mobile AS Mobile, b.email AS EMail, IFNULL(w.code, '''') AS WardID FROM JAC.patient_basic b JOIN JAC.patient_hospital_no h ON h.lnkpid = b.lnkpid LEFT JOIN JAC_Super.x_active_inpatients a ON a.lnkpid = b.lnkpid LEFT JOIN JAC.ward w ON w.lnklrb = a.lnklrb WHERE h.lnkphn = {PATIENTID}',NULL),
('NAMEQRY','Name query','SELECT b.nhs_no AS NationalID, h.lnkphn AS LocalID, b.forenames AS Forename, b.surname AS FamilyName, b.dob AS DOB, CASE b.sex WHEN ''M'' THEN 1 WHEN ''F'' THEN 2 ELSE 0 END AS Gender, b.address AS Address, b.mobile AS Mobile, b.email AS EMail FROM JAC.patient_basic b JOIN JAC.patient_hospital_no h ON h.lnkpid = b.lnkpid WHERE b.forenames = {FORENAME} AND b.surname = {FAMILYNAME} AND b.dob = {DOB} ORDER BY h.lnkphn',NULL),
('GETADDAPI','Address look-up key','',NULL),
('REPORTSLST','Report service','http://127.0.0.1:8085/ReportServer/reportservice2010.asmx',NULL),
('REPORTSURL','Prescription reports','http://127.0.0.1:8085/ReportServer?/PTS/',NULL),
('ACTRPTSURL','Activity reports','http://127.0.0.1:8085/ReportServer?/PTSActivity/',NULL),
('CDRPTSURL','CD register reports','http://127.0.0.1:8085/ReportServer?/PTSCD/',NULL),
('REPORTSDIR','Report folder','/PTS',NULL),
('LABELSDIR','Label report folder','/Labels/',NULL),
('REPORTSVER','Report server version','2016',NULL),
('REPORTMAX','Report row limit','500',NULL),
('EMAILSERV','Mail server','127.0.0.1',NULL),
('EMAILPORT','Mail port','2525',NULL),
('EMAILSSL','Mail SSL','False',NULL),
('EMAILUSER','Mail user','NONE',NULL),
('EMAILPASS','Mail password','',NULL),
('EMAILFROM','Mail sender','pts@pharmacy.example',NULL),
('SMSTYPE','Text message provider','txtlocal',NULL),
('SMSURL','Text message address','http://127.0.0.1:8087/txtlocal',NULL),
('SMSUSER','Text message user','pts',NULL),
('SMSPASS','Text message password','pts',NULL),
('SMSAPIID','Text message key','PTS',NULL),
('HL7RCVRS','HL7 receivers','127.0.0.1;2575;PTSRECEIVER',NULL),
('MEDURL','Renrario address','http://127.0.0.1:8088',NULL),
('MEDID','Renrario client','pts',NULL),
('MEDSEC','Renrario secret','pts-secret',NULL),
('REGCS','Registration confirmed subject','registration confirmed',NULL),
('REGCB','Registration confirmed body','Dear {0}, your registration is confirmed. Sign in at {1}.',NULL),
('REGDS','Registration declined subject','registration declined',NULL),
('REGDB','Registration declined body','Dear {0}, your registration was declined.',NULL),
('REGOUS','Logon allocated subject','Windows logon allocated',NULL),
('REGOUB','Logon allocated body','Dear {0}, your Windows logon now signs you in. Sign in at {1}.',NULL);

INSERT INTO JobRoles (JobRoleID, Description) VALUES (1,'Administrator'),(2,'Pharmacy staff'),(3,'Ward staff');

INSERT INTO Activities (ActivityID, Description, PrescriptionRelated, Colour, Instant, CheckNoOfItems, ShowOnErrorRecordings, TargetElapsedMins, ChartOrder) VALUES
(1,'Start',1,'3366ff',1,0,0,0,1),
(2,'Returned unable to dispense',1,'cc0000',1,0,1,0,-1),
(3,'Collected',1,'009933',1,0,0,0,-1),
(4,'Dispense',1,'ff9900',0,1,1,30,2),
(5,'Check',1,'9933cc',0,0,1,15,3);
INSERT INTO JobRoleActivities (JobRole_JobRoleID, Activity_ActivityID) VALUES (1,1),(1,2),(1,3),(1,4),(1,5),(2,1),(2,2),(2,3),(2,4),(2,5),(3,3);

INSERT INTO Dispensaries (DispensaryID, Description, ClearBookedInBy, DuplicateCheckDuration, UseQRCodes, TicketNumberFormat, TicketNumberResetDuration, TicketNumberStart, TicketNumbersSpanTypes, MinimumWait, AvgWaitLastHourOnly, ShowResponsiblePharmacist, CollectionStatusIncomplete, CollectionStatusReady, CollectionStatusFlagged,
  MondayOpeningTime, MondayClosingTime, TuesdayOpeningTime, TuesdayClosingTime, WednesdayOpeningTime, WednesdayClosingTime, ThursdayOpeningTime, ThursdayClosingTime, FridayOpeningTime, FridayClosingTime, SaturdayOpeningTime, SaturdayClosingTime, SundayOpeningTime, SundayClosingTime,
  ContactInformation, ShowOnLogin, EPrescribingID, UsingCDKeyHandovers, BalanceCheckInterval) VALUES
(1,'Main Pharmacy',1,120,0,'A#',0,1,0,20,1,1,'In progress','Ready for collection','Come to Counter',
 '08:00','20:00','08:00','20:00','08:00','20:00','08:00','20:00','08:00','20:00','09:00','17:00','09:00','17:00','Extension 1234',1,'MAIN',0,1);

INSERT INTO Printers (PrinterID, Description, Path) VALUES (1,'Browser printing','LOCAL'),(2,'Pharmacy label printer','PTS_LABELS');
INSERT INTO DispensaryPrinters (DispensaryPrinterID, DispensaryID, PrinterID, isAutomatedDefault) VALUES (1,1,1,''),(2,1,2,'1');

INSERT INTO Wards (WardID, Description, IsOpen, EPrescribingID, IsDischargeLounge, UsingCDKeyHandovers, BalanceCheckInterval) VALUES
(1,'Ward A',1,'WA',0,0,1),(2,'Ward B',1,'WB',0,0,1);
INSERT INTO WardDispensaries (WardDispensaryID, WardID, DispensaryID, isAutomatedDefault) VALUES (1,1,1,1),(2,2,1,1);

INSERT INTO PrescriptionTypes (PrescriptionTypeID, Description, Abbreviation, ItemsDescription, TargetCompletionMins, TargetDeliveryMins, PrintLabels, LabelStyle, PrintTickets, RecordCollection, RecordDelivery, NoOfPatientsForBookingIn, SplitMultiplePatients,
  ShowNationalID, ShowLocalID, ShowVisitNumber, ShowTitle, ShowForename, ShowFamilyname, ShowGender, ShowDOB, ShowMobile, ShowEMail, ShowAddress, ShowDrugs, DrugSourceList, DrugStockType, ShowDoseUnits, ShowDoseFrequency, ShowRequestedDateTime, ShowCostCentres,
  AmberMethod, AmberNumber, Active, SendHL7StatusChangeMessages, SendHL7ActivityChangeMessages, RestartDays, Colour, PublicStatusCheckSecurityField, EPrescribeStartType, PrintLabelStatus, ReprintLabelPrinter, ShowOnHomepageStats, RecalculateTargetCompletionTimeOnStart,
  isRegimen, requiresPassword, dispensaryCloseNotesDelay, RenrarioIntegration, ExcludeFromGroupCollection, ApplicableSchedules, RepeatFrequency) VALUES
(1,'Discharge prescription','TTO','Items',120,240,0,0,0,1,1,1,0, 1,1,0,1,1,1,1,1,1,1,1,1,0,2,1,1,1,0, 0,75,1,0,0,7,'3366ff','DOB',1,NULL,0,1,0, 0,0,0,0,0,2047,0),
(2,'Chemotherapy regimen','REG','Items',120,240,0,0,0,1,1,1,0, 1,1,0,1,1,1,1,1,1,1,1,0,0,2,1,1,1,0, 0,75,1,0,0,7,'cc6600','DOB',1,NULL,0,1,0, 1,0,0,0,0,2047,0);
INSERT INTO DispensaryPrescriptionTypes (Dispensary_DispensaryID, PrescriptionType_PrescriptionTypeID) VALUES (1,1),(1,2);
INSERT INTO PrescriptionTypeScanningSequences (PrescriptionTypeScanningSequenceId, PrescriptionTypeId, Sequence, ActivityId, IsOptional, ePrescribeCutOff) VALUES (1,1,1,1,0,0),(2,1,2,4,0,0),(3,1,3,5,0,0),(4,2,1,1,0,0),(5,2,2,4,0,0),(6,2,3,5,0,0);
INSERT INTO PrescriptionTypeRolePermissions (PrescriptionTypeRolePermissionID, PrescriptionTypeID, JobRoleID, Permission) VALUES (1,1,1,2),(2,1,2,2),(3,1,3,1),(4,2,1,2),(5,2,2,2),(6,2,3,1);

INSERT INTO Drugs (DrugID, Description, Discontinued, ControlledDrug, DoseUnits, MinDoses, Strength, RequiresWitness) VALUES
('1001','Paracetamol 500mg tablets',0,1,'tablets',1,'500mg',0),
('1002','Amoxicillin 250mg capsules',0,1,'capsules',1,'250mg',0),
('1003','Morphine sulfate 10mg/5ml oral solution',0,4,'ml',1,'10mg/5ml',1);
INSERT INTO DispensaryDrugs (DispensaryDrugID, DispensaryID, DrugID) VALUES (1,1,'1001'),(2,1,'1002'),(3,1,'1003');
-- A regimen: its items are booked in as batches of the discharge type, dated from the dispensary's opening times.
INSERT INTO Regimens (RegimenID, Description) VALUES (1,'Weekly pain relief');
INSERT INTO RegimenItems (RegimenItemID, RegimenID, PrescriptionTypeID, DrugID, Schedule, Doses, WeeklyRepititions, RepetitionType) VALUES (1,1,1,'1001',0,2,3,1),(2,1,1,'1002',1,1,1,1);

-- System notes carry the SystemNotes member name as their text; NoteType 6 is System.
INSERT INTO Notes (NoteID, Text, AbbreviatedText, NoteType, NoteMinPrescriptionDisplayStatus, DisplayOnLabel, DisplayOnTicket, FlagPatient, Icon, IconColour, SendPatientTextMessage, SendPatientEMailMessage, SendWardTextMessage, SendWardEMailMessage, SendDispensaryTextMessage, SendDispensaryEMailMessage, SuspendDuration, ErrorActivityID, HideOnResumption, ShowWhere) VALUES
(1,'SYSBAGERROR','Bag error',6,0,0,0,0,'fa-shopping-bag','cc0000',0,0,0,0,0,0,0,NULL,0,15),
(2,'SYSBAGOK','Bagged',6,0,0,0,0,'fa-shopping-bag','009933',0,0,0,0,0,0,0,NULL,0,15),
(3,'SYSBAGREMOVED','Removed from bag',6,0,0,0,0,'fa-shopping-bag','ff9900',0,0,0,0,0,0,0,NULL,0,15),
(4,'SYSMANUALCOMPLETE','Completed',6,0,0,0,0,'fa-check','009933',0,0,0,0,0,0,0,NULL,0,15),
(5,'SYSMANUALCOLLECT','Collected',6,0,0,0,0,'fa-hand-paper-o','009933',0,0,0,0,0,0,0,NULL,0,15),
(6,'SYSMANUALDELIVER','Delivered',6,0,0,0,0,'fa-truck','009933',0,0,0,0,0,0,0,NULL,0,15),
(7,'SYSCHANGEDISPENSARYERROR','Dispensary not changed',6,0,0,0,0,'fa-exchange','cc0000',0,0,0,0,0,0,0,NULL,0,15),
(8,'SYSCHANGEDISPENSARYOK','Dispensary changed',6,0,0,0,0,'fa-exchange','009933',0,0,0,0,0,0,0,NULL,0,15),
(9,'SYSDRUG','Drugs',6,0,0,0,0,'fa-medkit','3366ff',0,0,0,0,0,0,0,NULL,0,15),
(10,'SYSFIXEDCOMPLETION','Fixed completion time',6,0,0,0,0,'fa-clock-o','3366ff',0,0,0,0,0,0,0,NULL,0,15),
(11,'SYSCHANGEDWARDOK','Ward changed',6,0,0,0,0,'fa-bed','009933',0,0,0,0,0,0,0,NULL,0,15),
(12,'SYSCHANGEDWARDERROR','Ward not changed',6,0,0,0,0,'fa-bed','cc0000',0,0,0,0,0,0,0,NULL,0,15),
(13,'SYSTOFOLLOWTO','To follow created',6,0,0,0,0,'fa-share','3366ff',0,0,0,0,0,0,0,NULL,0,15),
(14,'SYSTOFOLLOWFROM','To follow from',6,0,0,0,0,'fa-reply','3366ff',0,0,0,0,0,0,0,NULL,0,15),
(15,'SYSCHANGETYPE','Type changed',6,0,0,0,0,'fa-tag','3366ff',0,0,0,0,0,0,0,NULL,0,15),
(16,'SYSCHANGENOITEMSDISP','Items dispensed changed',6,0,0,0,0,'fa-list-ol','3366ff',0,0,0,0,0,0,0,NULL,0,15),
(17,'SYSCOLLECTIONERROR','Collection error',6,0,0,0,0,'fa-hand-paper-o','cc0000',0,0,0,0,0,0,0,NULL,0,15),
(18,'SYSDELIVERYERROR','Delivery error',6,0,0,0,0,'fa-truck','cc0000',0,0,0,0,0,0,0,NULL,0,15),
(19,'SYSCOLLECTED','Collected',6,0,0,0,0,'fa-hand-paper-o','009933',0,0,0,0,0,0,0,NULL,0,15),
(20,'SYSDELIVERED','Delivered',6,0,0,0,0,'fa-truck','009933',0,0,0,0,0,0,0,NULL,0,15),
(21,'SYSRENRARIODISCREPANCY','Locker details differ',6,0,0,0,0,'fa-lock','cc0000',0,0,0,0,0,0,0,NULL,0,15),
(22,'SYSCHECKOK','Check passed',6,0,0,0,0,'fa-check-square-o','009933',0,0,0,0,0,0,0,NULL,0,15),
(23,'SYSCHECKNOTOK','Check failed',6,0,0,0,0,'fa-check-square-o','cc0000',0,0,0,0,0,0,0,NULL,0,15),
(24,'SYSATTACH','Attachment',6,0,0,0,0,'fa-paperclip','3366ff',0,0,0,0,0,0,0,NULL,0,15),
(25,'SYSREPEAT','Repeat prescription',6,0,0,0,0,'fa-repeat','3366ff',0,0,0,0,0,0,0,NULL,0,15),
(26,'SYSREPEATDATE','Repeat date',6,0,0,0,0,'fa-calendar','3366ff',0,0,0,0,0,0,0,NULL,0,15),
(27,'Cancelled at the ward''s request','Cancelled',0,0,1,1,0,'fa-ban','cc0000',0,0,0,0,0,0,0,NULL,0,15),
(28,'Suspended awaiting information','Suspended',1,0,1,1,0,'fa-pause','ff9900',0,0,0,0,0,0,30,NULL,1,15),
(29,'Patient to be contacted','Contact patient',2,8,1,0,2,'fa-comment','428bca',1,1,0,0,0,0,0,NULL,0,15),
(30,'Wrong drug selected','Error',3,0,0,0,0,'fa-exclamation-triangle','cc0000',0,0,0,0,0,0,0,4,0,15),
(31,'Ready for collection','Collection',7,0,0,0,1,'fa-hand-paper-o','009933',0,0,0,0,0,0,0,NULL,0,15),
(32,'Delivered to the ward','Delivery',8,0,0,0,0,'fa-truck','009933',0,0,0,0,0,0,0,NULL,0,15),
(33,'Handed to the patient','Handed over',2,0,0,0,0,'fa-check','009933',0,0,0,0,0,0,0,NULL,0,15),
(34,'Signed for by the ward','Signed for',2,0,0,0,0,'fa-check','009933',0,0,0,0,0,0,0,NULL,0,15);
INSERT INTO NoteRolePermissions (NoteID, JobRoleID, Permission)
SELECT n.NoteID, r.JobRoleID, IF(r.JobRoleID = 3, 1, 2) FROM Notes n CROSS JOIN JobRoles r WHERE n.NoteID >= 27;
INSERT INTO PrescriptionTypeNotes (PrescriptionTypeID, NoteID, SendTrigger) VALUES (1,33,3),(1,34,4);

INSERT INTO HomepageTabs (HomepageTabID, Description, TabStyle, ReportList, RefreshSeconds, DisplayPrescriptionStatsOnGroupHeader, DisplayItemStatsOnGroupHeader, DisplayAverageWaitOnColStatusGroupHeader, ShowProgressBar, ShowRelatedBatches, ShowPrescriptionIds) VALUES
(1,'Prescriptions',0,NULL,60,1,1,1,1,0,0),
(2,'Activities',9,NULL,60,0,0,0,0,0,0),
(3,'Report centre',6,'TurnaroundTimes,ItemsDispensed',0,0,0,0,0,0,0);
-- Styles: 0 Standard (the prescriptions list, grouped by status), 9 activity (its events), 6 Report (its reports' images).
INSERT INTO HomepageTabSorts (HomepageTabID, TableToSort, FieldToSort, SortIndex, SortDirection, IsGrouping) VALUES (1,'Prescriptions','Status',1,'ASC',1);

-- Users: the administrator and one template user per job role.
INSERT INTO AspNetUsers (Id, Name, ProfRegNo, ReceiveDispensaryNotifications, DefaultBookinPrinterID, DefaultBookinPrescriptionTypeID, DefaultBookinWardID, JobRoleID, EPrescribingID, PasswordDate, IsTemplate, TemplateUsedOnCreation, PTSActiveDirectoryToJobRoleMapID,
  Email, EmailConfirmed, PasswordHash, SecurityStamp, PhoneNumber, PhoneNumberConfirmed, TwoFactorEnabled, LockoutEndDateUtc, LockoutEnabled, AccessFailedCount, UserName) VALUES
('a0000000-0000-0000-0000-000000000001','Administrator','2000001',1,1,1,1,1,NULL,NOW(),0,1,0,'admin@pharmacy.example',1,'AOvGz3NNUQAvTR56SDNFofBzTATjxxmaJtWnCy4yfP7swUYfotVC9L8+AmNJe0bDwQ==','5b1f3f63-6f0a-4a43-9d5b-000000000001','',0,0,NULL,1,0,'admin'),
('TEMPLATE1','Administrator template',NULL,0,NULL,NULL,NULL,1,NULL,NOW(),1,1,0,NULL,0,'AGF70y95Eu5S2SKaxqd9fh5HbYDIEmhYl0+QT2oCB+6OKu+YnY5h1Q5h2GSdGiOEPw==','5b1f3f63-6f0a-4a43-9d5b-000000000002','',0,0,NULL,1,0,'TEMPLATE1'),
('TEMPLATE2','Pharmacy staff template',NULL,0,NULL,NULL,NULL,2,NULL,NOW(),1,2,0,NULL,0,'AGF70y95Eu5S2SKaxqd9fh5HbYDIEmhYl0+QT2oCB+6OKu+YnY5h1Q5h2GSdGiOEPw==','5b1f3f63-6f0a-4a43-9d5b-000000000003','',0,0,NULL,1,0,'TEMPLATE2'),
('TEMPLATE3','Ward staff template',NULL,0,NULL,NULL,NULL,3,NULL,NOW(),1,3,0,NULL,0,'AGF70y95Eu5S2SKaxqd9fh5HbYDIEmhYl0+QT2oCB+6OKu+YnY5h1Q5h2GSdGiOEPw==','5b1f3f63-6f0a-4a43-9d5b-000000000004','',0,0,NULL,1,0,'TEMPLATE3');

-- Claims: the administrator and its template get every permission; pharmacy staff work
-- prescriptions; ward staff book in, collect and see their wards.
CREATE TEMPORARY TABLE seedclaims (ClaimType VARCHAR(40), AdminValue VARCHAR(20), StaffValue VARCHAR(20), WardValue VARCHAR(20));
INSERT INTO seedclaims VALUES
('DISPENSARYSTAFF','True','True','False'),('BOOKIN','True','True','True'),('BOOKINUSER','True','True','False'),('BOOKINTARGET','True','True','False'),
('RECORDACTIVITY','True','True','False'),('EDITPRESCRIPTIONS','True','True','False'),('MOVETODISCHARGE','True','True','False'),('CANCEL','True','True','False'),
('SUSPEND','True','True','False'),('PASSWORD','True','True','True'),('REPORT','True','True','False'),('APPSETTINGS','True','False','False'),
('CREATENOTES','True','True','True'),('COLLECT','True','True','True'),('DELIVER','True','True','True'),('DELETENOTE','2','2','0'),('ATTACHMENTS','ADMIN','ADMIN','VIEW'),
('ENDOFDAY','True','True','False'),('SHOWRESPONSIBLE','True','True','False'),('SETRESPONSIBLE','2','1','0'),('SUPPORTCONTACT','True','False','False'),
('SHOWCOMPLETEDCOUNT','True','True','False'),('SHOWAVGWAITTODAY','True','True','False'),('SHOWAVGWAITLASTHOUR','True','True','False'),('SHOWACTIVITYRADAR','True','True','False'),
('PRINTLABEL','True','True','False'),('EDITVIEWS','True','True','False'),('SCREENMESSAGES','ADMIN','NONE','NONE'),('ACTIVITYREPORTS','True','True','False'),('CDREPORTS','True','False','False'),
('ACTIVITIES','ADMIN','NONE','NONE'),('BAGS','ADMIN','NONE','NONE'),('DISPENSARIES','ADMIN','NONE','NONE'),('DRUGS','ADMIN','NONE','NONE'),('USERS','ADMIN','NONE','NONE'),
('JOBROLES','ADMIN','NONE','NONE'),('NOTES','ADMIN','NONE','NONE'),('TYPES','ADMIN','NONE','NONE'),('REGIMENS','ADMIN','NONE','NONE'),('COSTCENTRES','ADMIN','NONE','NONE'),
('CDREASONSFORAMENDMENT','ADMIN','NONE','NONE'),('WARDS','ADMIN','NONE','NONE'),('WARDGROUPS','ADMIN','NONE','NONE'),('USERVIEWS','ADMIN','NONE','NONE'),
('PRINTERS','ADMIN','NONE','NONE'),('BARCODESHEETS','ADMIN','NONE','NONE'),('MISC','ADMIN','NONE','NONE'),('WARDSTOCKLIST','ADMIN','VIEW','VIEW'),('CDCREATEUSER','BOTH','NONE','NONE'),
('CDKEYHANDOVER','BOTH','BOTH','BOTH'),('CDBALANCE','BOTH','BOTH','BOTH'),('CDRECEIVEWARDSTOCK','BOTH','BOTH','BOTH'),('CDRECEIVEPATIENTSTOCK','BOTH','BOTH','BOTH'),('CDRECEIVESUPPLIERSTOCK','BOTH','BOTH','NONE'),
('CDRECEIVEFROMWARD','BOTH','BOTH','NONE'),('CDRECEIVEPATIENTSTOCKFROMWARD','BOTH','BOTH','NONE'),('CDAMENDWARDSTOCK','BOTH','BOTH','NONE'),('CDAMENDPATIENTSTOCK','BOTH','BOTH','NONE'),
('CDADMINISTERWARDSTOCK','BOTH','BOTH','BOTH'),('CDADMINISTERPATIENTSTOCK','BOTH','BOTH','BOTH'),('CDREMOVEWARDSTOCK','BOTH','BOTH','NONE'),('CDREMOVEPATIENTSTOCK','BOTH','BOTH','NONE'),
('CDDESTROYWARDSTOCK','BOTH','BOTH','NONE'),('CDDESTROYPATIENTSTOCK','BOTH','BOTH','NONE'),('ISGENERIC','False','False','False'),('ERROR','True','True','False'),('BAG','True','True','False');
INSERT INTO AspNetUserClaims (UserId, ClaimType, ClaimValue)
SELECT u.Id, c.ClaimType, CASE u.JobRoleID WHEN 1 THEN c.AdminValue WHEN 2 THEN c.StaffValue ELSE c.WardValue END FROM AspNetUsers u CROSS JOIN seedclaims c;
DROP TEMPORARY TABLE seedclaims;

INSERT INTO UserDispensaries (PTSUserId, DispensaryID, isDefault, displayOnHomepage, Active)
SELECT Id, 1, 1, 1, 1 FROM AspNetUsers WHERE JobRoleID IN (1,2);
INSERT INTO UserWards (PTSUserId, WardID, IsDefault)
SELECT Id, 1, 1 FROM AspNetUsers UNION ALL SELECT Id, 2, 0 FROM AspNetUsers;
INSERT INTO UserViews (PTSUserID, HomepageTabID, IsDefault, TabIndex)
SELECT Id, 1, 1, 1 FROM AspNetUsers UNION ALL SELECT Id, 2, 0, 2 FROM AspNetUsers WHERE JobRoleID IN (1,2)
UNION ALL SELECT Id, 3, 0, 3 FROM AspNetUsers WHERE JobRoleID IN (1,2);
