Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class PTSResources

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
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("PTSModels.PTSResources", GetType(PTSResources).Assembly)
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
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property _At() As String
            Get
                Return ResourceManager.GetString("_At", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Date() As String
            Get
                Return ResourceManager.GetString("_Date", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _DateTime() As String
            Get
                Return ResourceManager.GetString("_DateTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Event() As String
            Get
                Return ResourceManager.GetString("_Event", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _For() As String
            Get
                Return ResourceManager.GetString("_For", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _In() As String
            Get
                Return ResourceManager.GetString("_In", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _New() As String
            Get
                Return ResourceManager.GetString("_New", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Not() As String
            Get
                Return ResourceManager.GetString("_Not", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _On() As String
            Get
                Return ResourceManager.GetString("_On", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property _Optional() As String
            Get
                Return ResourceManager.GetString("_Optional", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AbbreviatedText() As String
            Get
                Return ResourceManager.GetString("AbbreviatedText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Abbreviation() As String
            Get
                Return ResourceManager.GetString("Abbreviation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Active() As String
            Get
                Return ResourceManager.GetString("Active", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Activities() As String
            Get
                Return ResourceManager.GetString("Activities", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Activity() As String
            Get
                Return ResourceManager.GetString("Activity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Add() As String
            Get
                Return ResourceManager.GetString("Add", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Address() As String
            Get
                Return ResourceManager.GetString("Address", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AmberMethod() As String
            Get
                Return ResourceManager.GetString("AmberMethod", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AmberNumber() As String
            Get
                Return ResourceManager.GetString("AmberNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AppLongTitle() As String
            Get
                Return ResourceManager.GetString("AppLongTitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property AppTitle() As String
            Get
                Return ResourceManager.GetString("AppTitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Bag() As String
            Get
                Return ResourceManager.GetString("Bag", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Bagged() As String
            Get
                Return ResourceManager.GetString("Bagged", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BaggedBy() As String
            Get
                Return ResourceManager.GetString("BaggedBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Bags() As String
            Get
                Return ResourceManager.GetString("Bags", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property BookedinBy() As String
            Get
                Return ResourceManager.GetString("BookedinBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Bookin() As String
            Get
                Return ResourceManager.GetString("Bookin", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property [By]() As String
            Get
                Return ResourceManager.GetString("By", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Cancel() As String
            Get
                Return ResourceManager.GetString("Cancel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Cancelled() As String
            Get
                Return ResourceManager.GetString("Cancelled", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CancelledBy() As String
            Get
                Return ResourceManager.GetString("CancelledBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Collect() As String
            Get
                Return ResourceManager.GetString("Collect", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Collected() As String
            Get
                Return ResourceManager.GetString("Collected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CollectedBy() As String
            Get
                Return ResourceManager.GetString("CollectedBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CollectionStatus() As String
            Get
                Return ResourceManager.GetString("CollectionStatus", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CollectWhenCompleted() As String
            Get
                Return ResourceManager.GetString("CollectWhenCompleted", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Complete() As String
            Get
                Return ResourceManager.GetString("Complete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Completed() As String
            Get
                Return ResourceManager.GetString("Completed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CompletedBy() As String
            Get
                Return ResourceManager.GetString("CompletedBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmCancellation() As String
            Get
                Return ResourceManager.GetString("ConfirmCancellation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ConfirmSuspension() As String
            Get
                Return ResourceManager.GetString("ConfirmSuspension", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Create() As String
            Get
                Return ResourceManager.GetString("Create", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property CurrentWard() As String
            Get
                Return ResourceManager.GetString("CurrentWard", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DateTimeRequired() As String
            Get
                Return ResourceManager.GetString("DateTimeRequired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Delete() As String
            Get
                Return ResourceManager.GetString("Delete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Deliver() As String
            Get
                Return ResourceManager.GetString("Deliver", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Delivered() As String
            Get
                Return ResourceManager.GetString("Delivered", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeliveredBy() As String
            Get
                Return ResourceManager.GetString("DeliveredBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeliverWhenCollected() As String
            Get
                Return ResourceManager.GetString("DeliverWhenCollected", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Delivery() As String
            Get
                Return ResourceManager.GetString("Delivery", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DeliveryStatus() As String
            Get
                Return ResourceManager.GetString("DeliveryStatus", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Description() As String
            Get
                Return ResourceManager.GetString("Description", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DescriptionOfItems() As String
            Get
                Return ResourceManager.GetString("DescriptionOfItems", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Details() As String
            Get
                Return ResourceManager.GetString("Details", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dispensaries() As String
            Get
                Return ResourceManager.GetString("Dispensaries", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Dispensary() As String
            Get
                Return ResourceManager.GetString("Dispensary", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DispensaryStatus() As String
            Get
                Return ResourceManager.GetString("DispensaryStatus", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DisplayExternally() As String
            Get
                Return ResourceManager.GetString("DisplayExternally", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DisplayOnLabel() As String
            Get
                Return ResourceManager.GetString("DisplayOnLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DisplayOnTicket() As String
            Get
                Return ResourceManager.GetString("DisplayOnTicket", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property DOB() As String
            Get
                Return ResourceManager.GetString("DOB", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Drugs() As String
            Get
                Return ResourceManager.GetString("Drugs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Edit() As String
            Get
                Return ResourceManager.GetString("Edit", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EditNotes() As String
            Get
                Return ResourceManager.GetString("EditNotes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EditPrescriptionTypes() As String
            Get
                Return ResourceManager.GetString("EditPrescriptionTypes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EMail() As String
            Get
                Return ResourceManager.GetString("EMail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EMailToDispensaryWillBeSent() As String
            Get
                Return ResourceManager.GetString("EMailToDispensaryWillBeSent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EMailToPatientWillBeSent() As String
            Get
                Return ResourceManager.GetString("EMailToPatientWillBeSent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EMailToWardWillBeSent() As String
            Get
                Return ResourceManager.GetString("EMailToWardWillBeSent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Ended() As String
            Get
                Return ResourceManager.GetString("Ended", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EPrescribeMapping() As String
            Get
                Return ResourceManager.GetString("EPrescribeMapping", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EPrescribeMappingCreate() As String
            Get
                Return ResourceManager.GetString("EPrescribeMappingCreate", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EPrescribeOrderSubType() As String
            Get
                Return ResourceManager.GetString("EPrescribeOrderSubType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property EPrescribeOrderType() As String
            Get
                Return ResourceManager.GetString("EPrescribeOrderType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorActivity() As String
            Get
                Return ResourceManager.GetString("ErrorActivity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ErrorRecorded() As String
            Get
                Return ResourceManager.GetString("ErrorRecorded", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FamilyName() As String
            Get
                Return ResourceManager.GetString("FamilyName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Forename() As String
            Get
                Return ResourceManager.GetString("Forename", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FreeTextRequired() As String
            Get
                Return ResourceManager.GetString("FreeTextRequired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property FullName() As String
            Get
                Return ResourceManager.GetString("FullName", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Gender() As String
            Get
                Return ResourceManager.GetString("Gender", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Home() As String
            Get
                Return ResourceManager.GetString("Home", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Hours() As String
            Get
                Return ResourceManager.GetString("Hours", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Icon() As String
            Get
                Return ResourceManager.GetString("Icon", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property IconColour() As String
            Get
                Return ResourceManager.GetString("IconColour", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Id() As String
            Get
                Return ResourceManager.GetString("Id", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Incomplete() As String
            Get
                Return ResourceManager.GetString("Incomplete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidActivity() As String
            Get
                Return ResourceManager.GetString("InvalidActivity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidActivityScanner() As String
            Get
                Return ResourceManager.GetString("InvalidActivityScanner", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidTargetType() As String
            Get
                Return ResourceManager.GetString("InvalidTargetType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidTargetTypeScanner() As String
            Get
                Return ResourceManager.GetString("InvalidTargetTypeScanner", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidUser() As String
            Get
                Return ResourceManager.GetString("InvalidUser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property InvalidUserScanner() As String
            Get
                Return ResourceManager.GetString("InvalidUserScanner", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Item() As String
            Get
                Return ResourceManager.GetString("Item", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Items() As String
            Get
                Return ResourceManager.GetString("Items", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LabelPrintHeader() As String
            Get
                Return ResourceManager.GetString("LabelPrintHeader", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LocalID() As String
            Get
                Return ResourceManager.GetString("LocalID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Lookups() As String
            Get
                Return ResourceManager.GetString("Lookups", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Message() As String
            Get
                Return ResourceManager.GetString("Message", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Mins() As String
            Get
                Return ResourceManager.GetString("Mins", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Mobile() As String
            Get
                Return ResourceManager.GetString("Mobile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MultiplePatients() As String
            Get
                Return ResourceManager.GetString("MultiplePatients", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MustChooseErrorActivity() As String
            Get
                Return ResourceManager.GetString("MustChooseErrorActivity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property MustChooseSuspendDuration() As String
            Get
                Return ResourceManager.GetString("MustChooseSuspendDuration", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NationalID() As String
            Get
                Return ResourceManager.GetString("NationalID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property No() As String
            Get
                Return ResourceManager.GetString("No", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoDispensed() As String
            Get
                Return ResourceManager.GetString("NoDispensed", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoMatchingPrescriptions() As String
            Get
                Return ResourceManager.GetString("NoMatchingPrescriptions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoNotesSearchResults() As String
            Get
                Return ResourceManager.GetString("NoNotesSearchResults", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoOfItems() As String
            Get
                Return ResourceManager.GetString("NoOfItems", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoOfPatientsForBookingIn() As String
            Get
                Return ResourceManager.GetString("NoOfPatientsForBookingIn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoPrescriptionTypeSearchResults() As String
            Get
                Return ResourceManager.GetString("NoPrescriptionTypeSearchResults", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoSearchResults() As String
            Get
                Return ResourceManager.GetString("NoSearchResults", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Note() As String
            Get
                Return ResourceManager.GetString("Note", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteDisplay() As String
            Get
                Return ResourceManager.GetString("NoteDisplay", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteMessage() As String
            Get
                Return ResourceManager.GetString("NoteMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteMessageSendFailedEMail() As String
            Get
                Return ResourceManager.GetString("NoteMessageSendFailedEMail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteMessageSendFailedText() As String
            Get
                Return ResourceManager.GetString("NoteMessageSendFailedText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteMessageStatusAPISettingsError() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusAPISettingsError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteMessageStatusInvalidEMail() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusInvalidEMail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteMessageStatusInvalidNumber() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusInvalidNumber", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteMessageStatusNoAddress() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusNoAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteMessageStatusNotApplicable() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusNotApplicable", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteMessageStatusOtherError() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusOtherError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteMessageStatusPendingEMail() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusPendingEMail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteMessageStatusPendingText() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusPendingText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteMessageStatusProviderError() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusProviderError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteMessageStatusSentEmail() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusSentEmail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteMessageStatusSentText() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusSentText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteMinPrescriptionDisplayStatus() As String
            Get
                Return ResourceManager.GetString("NoteMinPrescriptionDisplayStatus", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Notes() As String
            Get
                Return ResourceManager.GetString("Notes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NotesChooseIcon() As String
            Get
                Return ResourceManager.GetString("NotesChooseIcon", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NotesDelete() As String
            Get
                Return ResourceManager.GetString("NotesDelete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteSearch() As String
            Get
                Return ResourceManager.GetString("NoteSearch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NotesNoSelections() As String
            Get
                Return ResourceManager.GetString("NotesNoSelections", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteText() As String
            Get
                Return ResourceManager.GetString("NoteText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property NoteType() As String
            Get
                Return ResourceManager.GetString("NoteType", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OK() As String
            Get
                Return ResourceManager.GetString("OK", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property OriginatingWard() As String
            Get
                Return ResourceManager.GetString("OriginatingWard", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Patient() As String
            Get
                Return ResourceManager.GetString("Patient", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Pending() As String
            Get
                Return ResourceManager.GetString("Pending", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PercentageOfTarget() As String
            Get
                Return ResourceManager.GetString("PercentageOfTarget", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Prescription() As String
            Get
                Return ResourceManager.GetString("Prescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrescriptionAbbreviation() As String
            Get
                Return ResourceManager.GetString("PrescriptionAbbreviation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrescriptionID() As String
            Get
                Return ResourceManager.GetString("PrescriptionID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Prescriptions() As String
            Get
                Return ResourceManager.GetString("Prescriptions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrescriptionSearch() As String
            Get
                Return ResourceManager.GetString("PrescriptionSearch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrescriptionTypeBookingInOptions() As String
            Get
                Return ResourceManager.GetString("PrescriptionTypeBookingInOptions", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrescriptionTypeCreateActivity() As String
            Get
                Return ResourceManager.GetString("PrescriptionTypeCreateActivity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrescriptionTypeCreateDispensary() As String
            Get
                Return ResourceManager.GetString("PrescriptionTypeCreateDispensary", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrescriptionTypeCreateNote() As String
            Get
                Return ResourceManager.GetString("PrescriptionTypeCreateNote", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrescriptionTypeCreateWards() As String
            Get
                Return ResourceManager.GetString("PrescriptionTypeCreateWards", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrescriptionTypeDemographics() As String
            Get
                Return ResourceManager.GetString("PrescriptionTypeDemographics", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrescriptionTypeDispensaries() As String
            Get
                Return ResourceManager.GetString("PrescriptionTypeDispensaries", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrescriptionTypeNoSelections() As String
            Get
                Return ResourceManager.GetString("PrescriptionTypeNoSelections", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrescriptionTypeNote() As String
            Get
                Return ResourceManager.GetString("PrescriptionTypeNote", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrescriptionTypeScanningSequence() As String
            Get
                Return ResourceManager.GetString("PrescriptionTypeScanningSequence", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrescriptionTypesDelete() As String
            Get
                Return ResourceManager.GetString("PrescriptionTypesDelete", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrescriptionTypeSearch() As String
            Get
                Return ResourceManager.GetString("PrescriptionTypeSearch", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintBarcodes() As String
            Get
                Return ResourceManager.GetString("PrintBarcodes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Printer() As String
            Get
                Return ResourceManager.GetString("Printer", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintLabels() As String
            Get
                Return ResourceManager.GetString("PrintLabels", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintPatientIDLabel() As String
            Get
                Return ResourceManager.GetString("PrintPatientIDLabel", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PrintTickets() As String
            Get
                Return ResourceManager.GetString("PrintTickets", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PromptForDateTime() As String
            Get
                Return ResourceManager.GetString("PromptForDateTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PromptForFreeText() As String
            Get
                Return ResourceManager.GetString("PromptForFreeText", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property PromptForSignature() As String
            Get
                Return ResourceManager.GetString("PromptForSignature", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RAGStatus() As String
            Get
                Return ResourceManager.GetString("RAGStatus", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RecordedAt() As String
            Get
                Return ResourceManager.GetString("RecordedAt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RecordedBy() As String
            Get
                Return ResourceManager.GetString("RecordedBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RecordedOn() As String
            Get
                Return ResourceManager.GetString("RecordedOn", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RecordError() As String
            Get
                Return ResourceManager.GetString("RecordError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Remove() As String
            Get
                Return ResourceManager.GetString("Remove", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Reprint() As String
            Get
                Return ResourceManager.GetString("Reprint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReprintOnQtyDispenseChange() As String
            Get
                Return ResourceManager.GetString("ReprintOnQtyDispenseChange", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ReprintStyle() As String
            Get
                Return ResourceManager.GetString("ReprintStyle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RequestedDateTime() As String
            Get
                Return ResourceManager.GetString("RequestedDateTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RequiredByDateTime() As String
            Get
                Return ResourceManager.GetString("RequiredByDateTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property RestartDays() As String
            Get
                Return ResourceManager.GetString("RestartDays", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SearchAndReports() As String
            Get
                Return ResourceManager.GetString("SearchAndReports", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Seconds() As String
            Get
                Return ResourceManager.GetString("Seconds", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SelectAll() As String
            Get
                Return ResourceManager.GetString("SelectAll", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SendDispensaryEMailMessage() As String
            Get
                Return ResourceManager.GetString("SendDispensaryEMailMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SendDispensaryTextMessage() As String
            Get
                Return ResourceManager.GetString("SendDispensaryTextMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SendPatientEMailMessage() As String
            Get
                Return ResourceManager.GetString("SendPatientEMailMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SendPatientTextMessage() As String
            Get
                Return ResourceManager.GetString("SendPatientTextMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SendWardEMailMessage() As String
            Get
                Return ResourceManager.GetString("SendWardEMailMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SendWardTextMessage() As String
            Get
                Return ResourceManager.GetString("SendWardTextMessage", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowAddress() As String
            Get
                Return ResourceManager.GetString("ShowAddress", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowDOB() As String
            Get
                Return ResourceManager.GetString("ShowDOB", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowDrugs() As String
            Get
                Return ResourceManager.GetString("ShowDrugs", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowEMail() As String
            Get
                Return ResourceManager.GetString("ShowEMail", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowGender() As String
            Get
                Return ResourceManager.GetString("ShowGender", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowLocalID() As String
            Get
                Return ResourceManager.GetString("ShowLocalID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowMobile() As String
            Get
                Return ResourceManager.GetString("ShowMobile", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowNationalID() As String
            Get
                Return ResourceManager.GetString("ShowNationalID", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShownExternally() As String
            Get
                Return ResourceManager.GetString("ShownExternally", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowRequestedDateTime() As String
            Get
                Return ResourceManager.GetString("ShowRequestedDateTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ShowTitle() As String
            Get
                Return ResourceManager.GetString("ShowTitle", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SignatureRequired() As String
            Get
                Return ResourceManager.GetString("SignatureRequired", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SignOnDelivery() As String
            Get
                Return ResourceManager.GetString("SignOnDelivery", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Start() As String
            Get
                Return ResourceManager.GetString("Start", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Started() As String
            Get
                Return ResourceManager.GetString("Started", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StartedBy() As String
            Get
                Return ResourceManager.GetString("StartedBy", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Status() As String
            Get
                Return ResourceManager.GetString("Status", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StatusChanged() As String
            Get
                Return ResourceManager.GetString("StatusChanged", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StatusChangedScanner() As String
            Get
                Return ResourceManager.GetString("StatusChangedScanner", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property StatusScreens() As String
            Get
                Return ResourceManager.GetString("StatusScreens", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SuccessfullCreation() As String
            Get
                Return ResourceManager.GetString("SuccessfullCreation", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SuccessfullCreationScanner() As String
            Get
                Return ResourceManager.GetString("SuccessfullCreationScanner", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SuccessfullDeletion() As String
            Get
                Return ResourceManager.GetString("SuccessfullDeletion", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SuccessfullDeletionScanner() As String
            Get
                Return ResourceManager.GetString("SuccessfullDeletionScanner", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SuccessfullScan() As String
            Get
                Return ResourceManager.GetString("SuccessfullScan", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SuccessfulPrint() As String
            Get
                Return ResourceManager.GetString("SuccessfulPrint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SuccessfulScanScanner() As String
            Get
                Return ResourceManager.GetString("SuccessfulScanScanner", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Suspend() As String
            Get
                Return ResourceManager.GetString("Suspend", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SuspendDuration() As String
            Get
                Return ResourceManager.GetString("SuspendDuration", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Suspended() As String
            Get
                Return ResourceManager.GetString("Suspended", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SystemError() As String
            Get
                Return ResourceManager.GetString("SystemError", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property SystemErrorScanner() As String
            Get
                Return ResourceManager.GetString("SystemErrorScanner", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TargetCompletionTime() As String
            Get
                Return ResourceManager.GetString("TargetCompletionTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TargetDeliveryTime() As String
            Get
                Return ResourceManager.GetString("TargetDeliveryTime", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TargetTimes() As String
            Get
                Return ResourceManager.GetString("TargetTimes", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TextToDispensaryWillBeSent() As String
            Get
                Return ResourceManager.GetString("TextToDispensaryWillBeSent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TextToPatientWillBeSent() As String
            Get
                Return ResourceManager.GetString("TextToPatientWillBeSent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TextToWardWillBeSent() As String
            Get
                Return ResourceManager.GetString("TextToWardWillBeSent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TicketNo() As String
            Get
                Return ResourceManager.GetString("TicketNo", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Title() As String
            Get
                Return ResourceManager.GetString("Title", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Today() As String
            Get
                Return ResourceManager.GetString("Today", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Type() As String
            Get
                Return ResourceManager.GetString("Type", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnknownActivity() As String
            Get
                Return ResourceManager.GetString("UnknownActivity", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnknownActivityScanner() As String
            Get
                Return ResourceManager.GetString("UnknownActivityScanner", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnknownNote() As String
            Get
                Return ResourceManager.GetString("UnknownNote", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnknownNoteScanner() As String
            Get
                Return ResourceManager.GetString("UnknownNoteScanner", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnknownPrescription() As String
            Get
                Return ResourceManager.GetString("UnknownPrescription", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnknownPrescriptionScanner() As String
            Get
                Return ResourceManager.GetString("UnknownPrescriptionScanner", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnknownUser() As String
            Get
                Return ResourceManager.GetString("UnknownUser", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnknownUserScanner() As String
            Get
                Return ResourceManager.GetString("UnknownUserScanner", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Unsuccessful() As String
            Get
                Return ResourceManager.GetString("Unsuccessful", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property UnsuccessfulPrint() As String
            Get
                Return ResourceManager.GetString("UnsuccessfulPrint", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Updated() As String
            Get
                Return ResourceManager.GetString("Updated", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property User() As String
            Get
                Return ResourceManager.GetString("User", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Users() As String
            Get
                Return ResourceManager.GetString("Users", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ValidEvent() As String
            Get
                Return ResourceManager.GetString("ValidEvent", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ValidEventScanner() As String
            Get
                Return ResourceManager.GetString("ValidEventScanner", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property WaitingFor() As String
            Get
                Return ResourceManager.GetString("WaitingFor", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Ward() As String
            Get
                Return ResourceManager.GetString("Ward", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Wards() As String
            Get
                Return ResourceManager.GetString("Wards", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Welcome() As String
            Get
                Return ResourceManager.GetString("Welcome", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
