Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Class DisplayResources

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("PTSModels.PTSResources", GetType(Global.PTSModels.ApplicationDbContext).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Public Shared ReadOnly Property Activity() As String
            Get
                Return ResourceManager.GetString("Activity", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ActivityCancelledPres() As String
            Get
                Return ResourceManager.GetString("ActivityCancelledPres", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ActivityCancelledPresScanner() As String
            Get
                Return ResourceManager.GetString("ActivityCancelledPresScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ActivityInProgress() As String
            Get
                Return ResourceManager.GetString("ActivityInProgress", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ActivityInProgressScanner() As String
            Get
                Return ResourceManager.GetString("ActivityInProgressScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ActivityNoPermission() As String
            Get
                Return ResourceManager.GetString("ActivityNoPermission", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ActivityNoPermissionScanner() As String
            Get
                Return ResourceManager.GetString("ActivityNoPermissionScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ActivityPending() As String
            Get
                Return ResourceManager.GetString("ActivityPending", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ActivityPendingScanner() As String
            Get
                Return ResourceManager.GetString("ActivityPendingScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ActivityPrescriptionComplete() As String
            Get
                Return ResourceManager.GetString("ActivityPrescriptionComplete", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ActivityPrescriptionCompleteScanner() As String
            Get
                Return ResourceManager.GetString("ActivityPrescriptionCompleteScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ActivityPrescriptionNotInDispensary() As String
            Get
                Return ResourceManager.GetString("ActivityPrescriptionNotInDispensary", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ActivityPrescriptionNotInDispensaryScanner() As String
            Get
                Return ResourceManager.GetString("ActivityPrescriptionNotInDispensaryScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Add() As String
            Get
                Return ResourceManager.GetString("Add", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AddedToBag() As String
            Get
                Return ResourceManager.GetString("AddedToBag", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AddedToBagScanner() As String
            Get
                Return ResourceManager.GetString("AddedToBagScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AllocateLogonToUser() As String
            Get
                Return ResourceManager.GetString("AllocateLogonToUser", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AppLongTitle() As String
            Get
                Return ResourceManager.GetString("AppLongTitle", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AppTitle() As String
            Get
                Return ResourceManager.GetString("AppTitle", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AutomaticLogon() As String
            Get
                Return ResourceManager.GetString("AutomaticLogon", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Bag() As String
            Get
                Return ResourceManager.GetString("Bag", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BagErrorNotification() As String
            Get
                Return ResourceManager.GetString("BagErrorNotification", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Bagged() As String
            Get
                Return ResourceManager.GetString("Bagged", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BarcodeSheet() As String
            Get
                Return ResourceManager.GetString("BarcodeSheet", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CancellationRecordedDate() As String
            Get
                Return ResourceManager.GetString("CancellationRecordedDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CancellationRecordedReports() As String
            Get
                Return ResourceManager.GetString("CancellationRecordedReports", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CancellationsList() As String
            Get
                Return ResourceManager.GetString("CancellationsList", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Cancelled() As String
            Get
                Return ResourceManager.GetString("Cancelled", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CancelledBy() As String
            Get
                Return ResourceManager.GetString("CancelledBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CannotBeFound() As String
            Get
                Return ResourceManager.GetString("CannotBeFound", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CannotBeResponsible() As String
            Get
                Return ResourceManager.GetString("CannotBeResponsible", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CannotBeResponsibleScanner() As String
            Get
                Return ResourceManager.GetString("CannotBeResponsibleScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CannotDetermineDispensary() As String
            Get
                Return ResourceManager.GetString("CannotDetermineDispensary", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CannotReusePassword() As String
            Get
                Return ResourceManager.GetString("CannotReusePassword", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CheckValidationFailed() As String
            Get
                Return ResourceManager.GetString("CheckValidationFailed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Collected() As String
            Get
                Return ResourceManager.GetString("Collected", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CollectedBy() As String
            Get
                Return ResourceManager.GetString("CollectedBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CollectedDOW() As String
            Get
                Return ResourceManager.GetString("CollectedDOW", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CollectedTime() As String
            Get
                Return ResourceManager.GetString("CollectedTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Collection() As String
            Get
                Return ResourceManager.GetString("Collection", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CollectionNoteRecorded() As String
            Get
                Return ResourceManager.GetString("CollectionNoteRecorded", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CollectionNoteRecordedDate() As String
            Get
                Return ResourceManager.GetString("CollectionNoteRecordedDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CollectionsList() As String
            Get
                Return ResourceManager.GetString("CollectionsList", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Completed() As String
            Get
                Return ResourceManager.GetString("Completed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CompletedBy() As String
            Get
                Return ResourceManager.GetString("CompletedBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CompletedDOW() As String
            Get
                Return ResourceManager.GetString("CompletedDOW", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CompletedTime() As String
            Get
                Return ResourceManager.GetString("CompletedTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ConfirmRegistration() As String
            Get
                Return ResourceManager.GetString("ConfirmRegistration", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CostCentre() As String
            Get
                Return ResourceManager.GetString("CostCentre", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Created() As String
            Get
                Return ResourceManager.GetString("Created", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Current() As String
            Get
                Return ResourceManager.GetString("Current", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CurrentWard() As String
            Get
                Return ResourceManager.GetString("CurrentWard", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DOB() As String
            Get
                Return ResourceManager.GetString("DOB", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DateTimeRequired() As String
            Get
                Return ResourceManager.GetString("DateTimeRequired", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultDispChanged() As String
            Get
                Return ResourceManager.GetString("DefaultDispChanged", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultWardChanged() As String
            Get
                Return ResourceManager.GetString("DefaultWardChanged", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Delivered() As String
            Get
                Return ResourceManager.GetString("Delivered", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeliveredBy() As String
            Get
                Return ResourceManager.GetString("DeliveredBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeliveredDOW() As String
            Get
                Return ResourceManager.GetString("DeliveredDOW", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeliveredTime() As String
            Get
                Return ResourceManager.GetString("DeliveredTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeliveriesList() As String
            Get
                Return ResourceManager.GetString("DeliveriesList", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Delivery() As String
            Get
                Return ResourceManager.GetString("Delivery", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeliveryNoteRecorded() As String
            Get
                Return ResourceManager.GetString("DeliveryNoteRecorded", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeliveryNoteRecordedDate() As String
            Get
                Return ResourceManager.GetString("DeliveryNoteRecordedDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DenyRegistration() As String
            Get
                Return ResourceManager.GetString("DenyRegistration", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Dispensaries() As String
            Get
                Return ResourceManager.GetString("Dispensaries", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Dispensary() As String
            Get
                Return ResourceManager.GetString("Dispensary", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Dispensed() As String
            Get
                Return ResourceManager.GetString("Dispensed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DrugDispensedRequired() As String
            Get
                Return ResourceManager.GetString("DrugDispensedRequired", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DrugRequestedRequired() As String
            Get
                Return ResourceManager.GetString("DrugRequestedRequired", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Drugs() As String
            Get
                Return ResourceManager.GetString("Drugs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DrugsNoSelections() As String
            Get
                Return ResourceManager.GetString("DrugsNoSelections", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DuplicateEMail() As String
            Get
                Return ResourceManager.GetString("DuplicateEMail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DuplicateOf() As String
            Get
                Return ResourceManager.GetString("DuplicateOf", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DurationCollectionToDelivery() As String
            Get
                Return ResourceManager.GetString("DurationCollectionToDelivery", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DurationCompletionToCollection() As String
            Get
                Return ResourceManager.GetString("DurationCompletionToCollection", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DurationReqestedToStart() As String
            Get
                Return ResourceManager.GetString("DurationReqestedToStart", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DurationStartToCompletion() As String
            Get
                Return ResourceManager.GetString("DurationStartToCompletion", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EMail() As String
            Get
                Return ResourceManager.GetString("EMail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPrescribingID() As String
            Get
                Return ResourceManager.GetString("EPrescribingID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorList() As String
            Get
                Return ResourceManager.GetString("ErrorList", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorRecordedDate() As String
            Get
                Return ResourceManager.GetString("ErrorRecordedDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorRecordedReports() As String
            Get
                Return ResourceManager.GetString("ErrorRecordedReports", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Existing() As String
            Get
                Return ResourceManager.GetString("Existing", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FamilyName() As String
            Get
                Return ResourceManager.GetString("FamilyName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FreeTextRequired() As String
            Get
                Return ResourceManager.GetString("FreeTextRequired", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Gender() As String
            Get
                Return ResourceManager.GetString("Gender", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HomePageView() As String
            Get
                Return ResourceManager.GetString("HomePageView", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidActivity() As String
            Get
                Return ResourceManager.GetString("InvalidActivity", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidActivityScanner() As String
            Get
                Return ResourceManager.GetString("InvalidActivityScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidBag() As String
            Get
                Return ResourceManager.GetString("InvalidBag", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidBagScanner() As String
            Get
                Return ResourceManager.GetString("InvalidBagScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidDrug() As String
            Get
                Return ResourceManager.GetString("InvalidDrug", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidNote() As String
            Get
                Return ResourceManager.GetString("InvalidNote", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidNoteScanner() As String
            Get
                Return ResourceManager.GetString("InvalidNoteScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidPrescription() As String
            Get
                Return ResourceManager.GetString("InvalidPrescription", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidPrescriptionScanner() As String
            Get
                Return ResourceManager.GetString("InvalidPrescriptionScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidStatus() As String
            Get
                Return ResourceManager.GetString("InvalidStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidStatusForBagging() As String
            Get
                Return ResourceManager.GetString("InvalidStatusForBagging", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidStatusForBaggingScanner() As String
            Get
                Return ResourceManager.GetString("InvalidStatusForBaggingScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidTargetType() As String
            Get
                Return ResourceManager.GetString("InvalidTargetType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidTargetTypeScanner() As String
            Get
                Return ResourceManager.GetString("InvalidTargetTypeScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidUser() As String
            Get
                Return ResourceManager.GetString("InvalidUser", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidUserDispensary() As String
            Get
                Return ResourceManager.GetString("InvalidUserDispensary", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidUserDispensaryScanner() As String
            Get
                Return ResourceManager.GetString("InvalidUserDispensaryScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property InvalidUserScanner() As String
            Get
                Return ResourceManager.GetString("InvalidUserScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Item() As String
            Get
                Return ResourceManager.GetString("Item", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property JobRole() As String
            Get
                Return ResourceManager.GetString("JobRole", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalID() As String
            Get
                Return ResourceManager.GetString("LocalID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Message() As String
            Get
                Return ResourceManager.GetString("Message", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MissingActivity() As String
            Get
                Return ResourceManager.GetString("MissingActivity", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MissingActivityScanner() As String
            Get
                Return ResourceManager.GetString("MissingActivityScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Mobile() As String
            Get
                Return ResourceManager.GetString("Mobile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Multiple() As String
            Get
                Return ResourceManager.GetString("Multiple", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MultiplePatients() As String
            Get
                Return ResourceManager.GetString("MultiplePatients", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MustChooseErrorActivity() As String
            Get
                Return ResourceManager.GetString("MustChooseErrorActivity", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MustChooseSuspendDuration() As String
            Get
                Return ResourceManager.GetString("MustChooseSuspendDuration", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Name() As String
            Get
                Return ResourceManager.GetString("Name", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NationalID() As String
            Get
                Return ResourceManager.GetString("NationalID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property No() As String
            Get
                Return ResourceManager.GetString("No", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoEMail() As String
            Get
                Return ResourceManager.GetString("NoEMail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoMatchingPrescriptions() As String
            Get
                Return ResourceManager.GetString("NoMatchingPrescriptions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoOfItems() As String
            Get
                Return ResourceManager.GetString("NoOfItems", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoPermissionToChangeOwnPassword() As String
            Get
                Return ResourceManager.GetString("NoPermissionToChangeOwnPassword", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoPermissionToChangePassword() As String
            Get
                Return ResourceManager.GetString("NoPermissionToChangePassword", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoPermissionToChangePasswords() As String
            Get
                Return ResourceManager.GetString("NoPermissionToChangePasswords", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoPermissionToView() As String
            Get
                Return ResourceManager.GetString("NoPermissionToView", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoSearchResults() As String
            Get
                Return ResourceManager.GetString("NoSearchResults", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoStatusChangeNotes() As String
            Get
                Return ResourceManager.GetString("NoStatusChangeNotes", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoStatusChangeNotesScanner() As String
            Get
                Return ResourceManager.GetString("NoStatusChangeNotesScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Note() As String
            Get
                Return ResourceManager.GetString("Note", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotesList() As String
            Get
                Return ResourceManager.GetString("NotesList", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotesTextContains() As String
            Get
                Return ResourceManager.GetString("NotesTextContains", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OK() As String
            Get
                Return ResourceManager.GetString("OK", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OriginatingWard() As String
            Get
                Return ResourceManager.GetString("OriginatingWard", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OtherNoteRecordedDate() As String
            Get
                Return ResourceManager.GetString("OtherNoteRecordedDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OtherNoteRecordedReports() As String
            Get
                Return ResourceManager.GetString("OtherNoteRecordedReports", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PasswordClickHere() As String
            Get
                Return ResourceManager.GetString("PasswordClickHere", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Patient() As String
            Get
                Return ResourceManager.GetString("Patient", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Pending() As String
            Get
                Return ResourceManager.GetString("Pending", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PercentageOfDeliveryTarget() As String
            Get
                Return ResourceManager.GetString("PercentageOfDeliveryTarget", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PercentageOfTarget() As String
            Get
                Return ResourceManager.GetString("PercentageOfTarget", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Prescription() As String
            Get
                Return ResourceManager.GetString("Prescription", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrescriptionAbbreviation() As String
            Get
                Return ResourceManager.GetString("PrescriptionAbbreviation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrescriptionID() As String
            Get
                Return ResourceManager.GetString("PrescriptionID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrescriptionType() As String
            Get
                Return ResourceManager.GetString("PrescriptionType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Prescriptions() As String
            Get
                Return ResourceManager.GetString("Prescriptions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Printer() As String
            Get
                Return ResourceManager.GetString("Printer", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProfRegNo() As String
            Get
                Return ResourceManager.GetString("ProfRegNo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RAGStatus() As String
            Get
                Return ResourceManager.GetString("RAGStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Regimen() As String
            Get
                Return ResourceManager.GetString("Regimen", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RegisterConfirmation() As String
            Get
                Return ResourceManager.GetString("RegisterConfirmation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Registration() As String
            Get
                Return ResourceManager.GetString("Registration", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RemovedFromBag() As String
            Get
                Return ResourceManager.GetString("RemovedFromBag", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RemovedFromBagScanner() As String
            Get
                Return ResourceManager.GetString("RemovedFromBagScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RepeatDate() As String
            Get
                Return ResourceManager.GetString("RepeatDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequestedDOW() As String
            Get
                Return ResourceManager.GetString("RequestedDOW", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequestedDateTime() As String
            Get
                Return ResourceManager.GetString("RequestedDateTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequestedTime() As String
            Get
                Return ResourceManager.GetString("RequestedTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ResetPassword() As String
            Get
                Return ResourceManager.GetString("ResetPassword", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ResponsiblePharmacist() As String
            Get
                Return ResourceManager.GetString("ResponsiblePharmacist", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ResponsiblePharmacistChanged() As String
            Get
                Return ResourceManager.GetString("ResponsiblePharmacistChanged", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ResponsiblePharmacistChangedScanner() As String
            Get
                Return ResourceManager.GetString("ResponsiblePharmacistChangedScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ResponsiblePharmacistFor() As String
            Get
                Return ResourceManager.GetString("ResponsiblePharmacistFor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SignatureRequired() As String
            Get
                Return ResourceManager.GetString("SignatureRequired", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Started() As String
            Get
                Return ResourceManager.GetString("Started", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property StartedBy() As String
            Get
                Return ResourceManager.GetString("StartedBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property StartedDOW() As String
            Get
                Return ResourceManager.GetString("StartedDOW", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property StartedTime() As String
            Get
                Return ResourceManager.GetString("StartedTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Status() As String
            Get
                Return ResourceManager.GetString("Status", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property StatusUncheckable() As String
            Get
                Return ResourceManager.GetString("StatusUncheckable", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SuccessfulScanScanner() As String
            Get
                Return ResourceManager.GetString("SuccessfulScanScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SuccessfullCreation() As String
            Get
                Return ResourceManager.GetString("SuccessfullCreation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SuccessfullCreationScanner() As String
            Get
                Return ResourceManager.GetString("SuccessfullCreationScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SuccessfullDeletion() As String
            Get
                Return ResourceManager.GetString("SuccessfullDeletion", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SuccessfullDeletionScanner() As String
            Get
                Return ResourceManager.GetString("SuccessfullDeletionScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SuccessfullScan() As String
            Get
                Return ResourceManager.GetString("SuccessfullScan", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SuspendDuration() As String
            Get
                Return ResourceManager.GetString("SuspendDuration", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Suspended() As String
            Get
                Return ResourceManager.GetString("Suspended", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SuspensionRecordedDate() As String
            Get
                Return ResourceManager.GetString("SuspensionRecordedDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SuspensionRecordedReports() As String
            Get
                Return ResourceManager.GetString("SuspensionRecordedReports", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SuspensionsList() As String
            Get
                Return ResourceManager.GetString("SuspensionsList", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SystemError() As String
            Get
                Return ResourceManager.GetString("SystemError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SystemErrorScanner() As String
            Get
                Return ResourceManager.GetString("SystemErrorScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SystemList() As String
            Get
                Return ResourceManager.GetString("SystemList", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SystemNoteRecordedDate() As String
            Get
                Return ResourceManager.GetString("SystemNoteRecordedDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SystemNoteRecordedReports() As String
            Get
                Return ResourceManager.GetString("SystemNoteRecordedReports", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TargetCompletionTime() As String
            Get
                Return ResourceManager.GetString("TargetCompletionTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TargetDeliveryTime() As String
            Get
                Return ResourceManager.GetString("TargetDeliveryTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TelreZaRenewal() As String
            Get
                Return ResourceManager.GetString("TelreZaRenewal", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TicketNo() As String
            Get
                Return ResourceManager.GetString("TicketNo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ToFollow() As String
            Get
                Return ResourceManager.GetString("ToFollow", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TooManyItems() As String
            Get
                Return ResourceManager.GetString("TooManyItems", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TooManyItemsScanner() As String
            Get
                Return ResourceManager.GetString("TooManyItemsScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Type() As String
            Get
                Return ResourceManager.GetString("Type", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UnknownActivity() As String
            Get
                Return ResourceManager.GetString("UnknownActivity", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UnknownActivityScanner() As String
            Get
                Return ResourceManager.GetString("UnknownActivityScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UnknownPrescription() As String
            Get
                Return ResourceManager.GetString("UnknownPrescription", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UnknownPrescriptionScanner() As String
            Get
                Return ResourceManager.GetString("UnknownPrescriptionScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UnknownUser() As String
            Get
                Return ResourceManager.GetString("UnknownUser", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UnknownUserScanner() As String
            Get
                Return ResourceManager.GetString("UnknownUserScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property User() As String
            Get
                Return ResourceManager.GetString("User", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UserNameOrEMail() As String
            Get
                Return ResourceManager.GetString("UserNameOrEMail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UserNotAllocatedToWard() As String
            Get
                Return ResourceManager.GetString("UserNotAllocatedToWard", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ValidEvent() As String
            Get
                Return ResourceManager.GetString("ValidEvent", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ValidEventScanner() As String
            Get
                Return ResourceManager.GetString("ValidEventScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WaitingFor() As String
            Get
                Return ResourceManager.GetString("WaitingFor", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WaitingForCollection() As String
            Get
                Return ResourceManager.GetString("WaitingForCollection", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WaitingForDelivery() As String
            Get
                Return ResourceManager.GetString("WaitingForDelivery", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Ward() As String
            Get
                Return ResourceManager.GetString("Ward", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WardGroup() As String
            Get
                Return ResourceManager.GetString("WardGroup", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WardIfMissing() As String
            Get
                Return ResourceManager.GetString("WardIfMissing", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WardStockList() As String
            Get
                Return ResourceManager.GetString("WardStockList", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Wards() As String
            Get
                Return ResourceManager.GetString("Wards", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WindowsLoginAlreadyAssigned() As String
            Get
                Return ResourceManager.GetString("WindowsLoginAlreadyAssigned", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _Date() As String
            Get
                Return ResourceManager.GetString("_Date", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _Default() As String
            Get
                Return ResourceManager.GetString("_Default", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _For() As String
            Get
                Return ResourceManager.GetString("_For", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _New() As String
            Get
                Return ResourceManager.GetString("_New", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _Not() As String
            Get
                Return ResourceManager.GetString("_Not", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
