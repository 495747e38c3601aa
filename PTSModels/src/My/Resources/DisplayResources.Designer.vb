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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("PTSModels.PTSResources", GetType(DisplayResources).Assembly)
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

        Public Shared ReadOnly Property AbbreviatedText() As String
            Get
                Return ResourceManager.GetString("AbbreviatedText", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Abbreviation() As String
            Get
                Return ResourceManager.GetString("Abbreviation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Active() As String
            Get
                Return ResourceManager.GetString("Active", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Activity() As String
            Get
                Return ResourceManager.GetString("Activity", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Address() As String
            Get
                Return ResourceManager.GetString("Address", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AllPrescriptionTypes() As String
            Get
                Return ResourceManager.GetString("AllPrescriptionTypes", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Amber() As String
            Get
                Return ResourceManager.GetString("Amber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AmberMethod() As String
            Get
                Return ResourceManager.GetString("AmberMethod", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AmberMethodMins() As String
            Get
                Return ResourceManager.GetString("AmberMethodMins", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AmberMethodPercent() As String
            Get
                Return ResourceManager.GetString("AmberMethodPercent", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property AmberNumber() As String
            Get
                Return ResourceManager.GetString("AmberNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ApplicableSchedules() As String
            Get
                Return ResourceManager.GetString("ApplicableSchedules", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Bag() As String
            Get
                Return ResourceManager.GetString("Bag", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BagTypeDescription() As String
            Get
                Return ResourceManager.GetString("BagTypeDescription", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Bagged() As String
            Get
                Return ResourceManager.GetString("Bagged", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BaggedBy() As String
            Get
                Return ResourceManager.GetString("BaggedBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BalanceCheckInterval() As String
            Get
                Return ResourceManager.GetString("BalanceCheckInterval", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Between() As String
            Get
                Return ResourceManager.GetString("Between", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BookedinBy() As String
            Get
                Return ResourceManager.GetString("BookedinBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Bookin() As String
            Get
                Return ResourceManager.GetString("Bookin", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property BookinAndStart() As String
            Get
                Return ResourceManager.GetString("BookinAndStart", resourceCulture)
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

        Public Shared ReadOnly Property ChartOrder() As String
            Get
                Return ResourceManager.GetString("ChartOrder", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CheckNoOfItems() As String
            Get
                Return ResourceManager.GetString("CheckNoOfItems", resourceCulture)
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

        Public Shared ReadOnly Property CollectionStatusFlagged() As String
            Get
                Return ResourceManager.GetString("CollectionStatusFlagged", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CollectionStatusIncomplete() As String
            Get
                Return ResourceManager.GetString("CollectionStatusIncomplete", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CollectionStatusReady() As String
            Get
                Return ResourceManager.GetString("CollectionStatusReady", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Colour() As String
            Get
                Return ResourceManager.GetString("Colour", resourceCulture)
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

        Public Shared ReadOnly Property ConfirmCDSOP() As String
            Get
                Return ResourceManager.GetString("ConfirmCDSOP", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Contact() As String
            Get
                Return ResourceManager.GetString("Contact", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ControlledDrug() As String
            Get
                Return ResourceManager.GetString("ControlledDrug", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property CostCentre() As String
            Get
                Return ResourceManager.GetString("CostCentre", resourceCulture)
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

        Public Shared ReadOnly Property DefaultDispensary() As String
            Get
                Return ResourceManager.GetString("DefaultDispensary", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultEPrescribingPrescriptionTypeID() As String
            Get
                Return ResourceManager.GetString("DefaultEPrescribingPrescriptionTypeID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultEPrescribingUserID() As String
            Get
                Return ResourceManager.GetString("DefaultEPrescribingUserID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultPrinter() As String
            Get
                Return ResourceManager.GetString("DefaultPrinter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultType() As String
            Get
                Return ResourceManager.GetString("DefaultType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DefaultWard() As String
            Get
                Return ResourceManager.GetString("DefaultWard", resourceCulture)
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

        Public Shared ReadOnly Property DeliveredByDateTime() As String
            Get
                Return ResourceManager.GetString("DeliveredByDateTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DeliveryRAGStatus() As String
            Get
                Return ResourceManager.GetString("DeliveryRAGStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Description() As String
            Get
                Return ResourceManager.GetString("Description", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DescriptionOfItems() As String
            Get
                Return ResourceManager.GetString("DescriptionOfItems", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Discontinued() As String
            Get
                Return ResourceManager.GetString("Discontinued", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Dispensary() As String
            Get
                Return ResourceManager.GetString("Dispensary", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DispensaryClosingActivityID() As String
            Get
                Return ResourceManager.GetString("DispensaryClosingActivityID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisplayAverageWaitOnColStatusGroupHeader() As String
            Get
                Return ResourceManager.GetString("DisplayAverageWaitOnColStatusGroupHeader", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisplayItemStatsOnGroupHeader() As String
            Get
                Return ResourceManager.GetString("DisplayItemStatsOnGroupHeader", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisplayOnLabel() As String
            Get
                Return ResourceManager.GetString("DisplayOnLabel", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisplayOnTicket() As String
            Get
                Return ResourceManager.GetString("DisplayOnTicket", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DisplayPrescriptionStatsOnGroupHeader() As String
            Get
                Return ResourceManager.GetString("DisplayPrescriptionStatsOnGroupHeader", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DoseUnits() As String
            Get
                Return ResourceManager.GetString("DoseUnits", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Drug() As String
            Get
                Return ResourceManager.GetString("Drug", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property DrugSourceList() As String
            Get
                Return ResourceManager.GetString("DrugSourceList", resourceCulture)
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

        Public Shared ReadOnly Property EPrescribeStartType() As String
            Get
                Return ResourceManager.GetString("EPrescribeStartType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property EPrescribingID() As String
            Get
                Return ResourceManager.GetString("EPrescribingID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ErrorActivity() As String
            Get
                Return ResourceManager.GetString("ErrorActivity", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ExcludeFromGroupCollection() As String
            Get
                Return ResourceManager.GetString("ExcludeFromGroupCollection", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Excluding() As String
            Get
                Return ResourceManager.GetString("Excluding", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FamilyName() As String
            Get
                Return ResourceManager.GetString("FamilyName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FlagDispensaryCollectionStatusFlagged() As String
            Get
                Return ResourceManager.GetString("FlagDispensaryCollectionStatusFlagged", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FlagNone() As String
            Get
                Return ResourceManager.GetString("FlagNone", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FlagNoteText() As String
            Get
                Return ResourceManager.GetString("FlagNoteText", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FlagPatient() As String
            Get
                Return ResourceManager.GetString("FlagPatient", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Forename() As String
            Get
                Return ResourceManager.GetString("Forename", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Formulary() As String
            Get
                Return ResourceManager.GetString("Formulary", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FridayClosingTime() As String
            Get
                Return ResourceManager.GetString("FridayClosingTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FridayOpeningTime() As String
            Get
                Return ResourceManager.GetString("FridayOpeningTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property FullName() As String
            Get
                Return ResourceManager.GetString("FullName", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Gender() As String
            Get
                Return ResourceManager.GetString("Gender", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Green() As String
            Get
                Return ResourceManager.GetString("Green", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property HideOnResumption() As String
            Get
                Return ResourceManager.GetString("HideOnResumption", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Hours() As String
            Get
                Return ResourceManager.GetString("Hours", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Icon() As String
            Get
                Return ResourceManager.GetString("Icon", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IconColour() As String
            Get
                Return ResourceManager.GetString("IconColour", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Incomplete() As String
            Get
                Return ResourceManager.GetString("Incomplete", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Instant() As String
            Get
                Return ResourceManager.GetString("Instant", resourceCulture)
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

        Public Shared ReadOnly Property IsDefault() As String
            Get
                Return ResourceManager.GetString("IsDefault", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IsDischargeLounge() As String
            Get
                Return ResourceManager.GetString("IsDischargeLounge", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IsGrouping() As String
            Get
                Return ResourceManager.GetString("IsGrouping", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IsOpen() As String
            Get
                Return ResourceManager.GetString("IsOpen", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property IsRegimen() As String
            Get
                Return ResourceManager.GetString("IsRegimen", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Item() As String
            Get
                Return ResourceManager.GetString("Item", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Items() As String
            Get
                Return ResourceManager.GetString("Items", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property JobRole() As String
            Get
                Return ResourceManager.GetString("JobRole", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LabelStyle() As String
            Get
                Return ResourceManager.GetString("LabelStyle", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property LocalID() As String
            Get
                Return ResourceManager.GetString("LocalID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MaxDispensaryLicences() As String
            Get
                Return ResourceManager.GetString("MaxDispensaryLicences", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessageFilter() As String
            Get
                Return ResourceManager.GetString("MessageFilter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessageFilterValues() As String
            Get
                Return ResourceManager.GetString("MessageFilterValues", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessagePosition() As String
            Get
                Return ResourceManager.GetString("MessagePosition", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessagePositionBottomCenter() As String
            Get
                Return ResourceManager.GetString("MessagePositionBottomCenter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessagePositionBottomLeft() As String
            Get
                Return ResourceManager.GetString("MessagePositionBottomLeft", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessagePositionBottomRight() As String
            Get
                Return ResourceManager.GetString("MessagePositionBottomRight", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessagePositionLargeCenter() As String
            Get
                Return ResourceManager.GetString("MessagePositionLargeCenter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessagePositionSmallCenter() As String
            Get
                Return ResourceManager.GetString("MessagePositionSmallCenter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessagePositionTopCenter() As String
            Get
                Return ResourceManager.GetString("MessagePositionTopCenter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessagePositionTopLeft() As String
            Get
                Return ResourceManager.GetString("MessagePositionTopLeft", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessagePositionTopRight() As String
            Get
                Return ResourceManager.GetString("MessagePositionTopRight", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessagePositionWideBottom() As String
            Get
                Return ResourceManager.GetString("MessagePositionWideBottom", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessagePositionWideCenter() As String
            Get
                Return ResourceManager.GetString("MessagePositionWideCenter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessagePositionWideTop() As String
            Get
                Return ResourceManager.GetString("MessagePositionWideTop", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessageText() As String
            Get
                Return ResourceManager.GetString("MessageText", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessageType() As String
            Get
                Return ResourceManager.GetString("MessageType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessageTypesExternal() As String
            Get
                Return ResourceManager.GetString("MessageTypesExternal", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessageTypesPatient() As String
            Get
                Return ResourceManager.GetString("MessageTypesPatient", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessageTypesPorter() As String
            Get
                Return ResourceManager.GetString("MessageTypesPorter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MessageTypesStaff() As String
            Get
                Return ResourceManager.GetString("MessageTypesStaff", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MinDoses() As String
            Get
                Return ResourceManager.GetString("MinDoses", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Mins() As String
            Get
                Return ResourceManager.GetString("Mins", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Mobile() As String
            Get
                Return ResourceManager.GetString("Mobile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MondayClosingTime() As String
            Get
                Return ResourceManager.GetString("MondayClosingTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MondayOpeningTime() As String
            Get
                Return ResourceManager.GetString("MondayOpeningTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Multiple() As String
            Get
                Return ResourceManager.GetString("Multiple", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MultipleDrugs() As String
            Get
                Return ResourceManager.GetString("MultipleDrugs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property MultiplePatients() As String
            Get
                Return ResourceManager.GetString("MultiplePatients", resourceCulture)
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

        Public Shared ReadOnly Property NoDispensed() As String
            Get
                Return ResourceManager.GetString("NoDispensed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoDrug() As String
            Get
                Return ResourceManager.GetString("NoDrug", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoOfItems() As String
            Get
                Return ResourceManager.GetString("NoOfItems", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoOfPatientDoses() As String
            Get
                Return ResourceManager.GetString("NoOfPatientDoses", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoOfPatientsForBookingIn() As String
            Get
                Return ResourceManager.GetString("NoOfPatientsForBookingIn", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoOfStockDoses() As String
            Get
                Return ResourceManager.GetString("NoOfStockDoses", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoOfTTODoses() As String
            Get
                Return ResourceManager.GetString("NoOfTTODoses", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteMessageSendFailedEMail() As String
            Get
                Return ResourceManager.GetString("NoteMessageSendFailedEMail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteMessageSendFailedText() As String
            Get
                Return ResourceManager.GetString("NoteMessageSendFailedText", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteMessageStatusAPISettingsError() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusAPISettingsError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteMessageStatusInvalidEMail() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusInvalidEMail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteMessageStatusInvalidNumber() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusInvalidNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteMessageStatusNoAddress() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusNoAddress", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteMessageStatusOtherError() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusOtherError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteMessageStatusPendingEMail() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusPendingEMail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteMessageStatusPendingText() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusPendingText", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteMessageStatusProviderError() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusProviderError", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteMessageStatusSentEmail() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusSentEmail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteMessageStatusSentText() As String
            Get
                Return ResourceManager.GetString("NoteMessageStatusSentText", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteMinPrescriptionDisplayStatus() As String
            Get
                Return ResourceManager.GetString("NoteMinPrescriptionDisplayStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteText() As String
            Get
                Return ResourceManager.GetString("NoteText", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteType() As String
            Get
                Return ResourceManager.GetString("NoteType", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteTypeCancellation() As String
            Get
                Return ResourceManager.GetString("NoteTypeCancellation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteTypeCollection() As String
            Get
                Return ResourceManager.GetString("NoteTypeCollection", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteTypeDelivery() As String
            Get
                Return ResourceManager.GetString("NoteTypeDelivery", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteTypeErrorOnly() As String
            Get
                Return ResourceManager.GetString("NoteTypeErrorOnly", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteTypeErrorWithCancellation() As String
            Get
                Return ResourceManager.GetString("NoteTypeErrorWithCancellation", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteTypeErrorWithSuspension() As String
            Get
                Return ResourceManager.GetString("NoteTypeErrorWithSuspension", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteTypeOther() As String
            Get
                Return ResourceManager.GetString("NoteTypeOther", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteTypeSuspension() As String
            Get
                Return ResourceManager.GetString("NoteTypeSuspension", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NoteTypeSystem() As String
            Get
                Return ResourceManager.GetString("NoteTypeSystem", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Notes() As String
            Get
                Return ResourceManager.GetString("Notes", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotesTextContains() As String
            Get
                Return ResourceManager.GetString("NotesTextContains", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property NotesTextDoesNotContain() As String
            Get
                Return ResourceManager.GetString("NotesTextDoesNotContain", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property OriginatingWard() As String
            Get
                Return ResourceManager.GetString("OriginatingWard", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Password() As String
            Get
                Return ResourceManager.GetString("Password", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Path() As String
            Get
                Return ResourceManager.GetString("Path", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Patient() As String
            Get
                Return ResourceManager.GetString("Patient", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PatientCancelledMessage() As String
            Get
                Return ResourceManager.GetString("PatientCancelledMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PatientCollectedMessage() As String
            Get
                Return ResourceManager.GetString("PatientCollectedMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PatientCompletedMessage() As String
            Get
                Return ResourceManager.GetString("PatientCompletedMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PatientIncompleteMessage() As String
            Get
                Return ResourceManager.GetString("PatientIncompleteMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PatientPleaseContactMessage() As String
            Get
                Return ResourceManager.GetString("PatientPleaseContactMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PatientPleaseReturnMessage() As String
            Get
                Return ResourceManager.GetString("PatientPleaseReturnMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PatientSuspendedMessage() As String
            Get
                Return ResourceManager.GetString("PatientSuspendedMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Patients() As String
            Get
                Return ResourceManager.GetString("Patients", resourceCulture)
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

        Public Shared ReadOnly Property PrescriptionID() As String
            Get
                Return ResourceManager.GetString("PrescriptionID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrescriptionRelated() As String
            Get
                Return ResourceManager.GetString("PrescriptionRelated", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrescriptionTypeColour() As String
            Get
                Return ResourceManager.GetString("PrescriptionTypeColour", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Prescriptions() As String
            Get
                Return ResourceManager.GetString("Prescriptions", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrintLabelStatus() As String
            Get
                Return ResourceManager.GetString("PrintLabelStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrintLabels() As String
            Get
                Return ResourceManager.GetString("PrintLabels", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrintTickets() As String
            Get
                Return ResourceManager.GetString("PrintTickets", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Printer() As String
            Get
                Return ResourceManager.GetString("Printer", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PrinterDescription() As String
            Get
                Return ResourceManager.GetString("PrinterDescription", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ProfRegNo() As String
            Get
                Return ResourceManager.GetString("ProfRegNo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property PublicStatusCheckSecurityField() As String
            Get
                Return ResourceManager.GetString("PublicStatusCheckSecurityField", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RAGStatus() As String
            Get
                Return ResourceManager.GetString("RAGStatus", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReadCDSOP() As String
            Get
                Return ResourceManager.GetString("ReadCDSOP", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RecalculateTargetCompletionTimeOnStart() As String
            Get
                Return ResourceManager.GetString("RecalculateTargetCompletionTimeOnStart", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReceiveAlerts() As String
            Get
                Return ResourceManager.GetString("ReceiveAlerts", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RecordCollection() As String
            Get
                Return ResourceManager.GetString("RecordCollection", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RecordDelivery() As String
            Get
                Return ResourceManager.GetString("RecordDelivery", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RecordedAt() As String
            Get
                Return ResourceManager.GetString("RecordedAt", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RecordedBy() As String
            Get
                Return ResourceManager.GetString("RecordedBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Red() As String
            Get
                Return ResourceManager.GetString("Red", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RefreshSeconds() As String
            Get
                Return ResourceManager.GetString("RefreshSeconds", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Regimen() As String
            Get
                Return ResourceManager.GetString("Regimen", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RegiminItems() As String
            Get
                Return ResourceManager.GetString("RegiminItems", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RenrarioIntegration() As String
            Get
                Return ResourceManager.GetString("RenrarioIntegration", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RepeatDate() As String
            Get
                Return ResourceManager.GetString("RepeatDate", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RepeatFrequency() As String
            Get
                Return ResourceManager.GetString("RepeatFrequency", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReprintLabelPrinter() As String
            Get
                Return ResourceManager.GetString("ReprintLabelPrinter", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReprintPrinterAutomatedDefault() As String
            Get
                Return ResourceManager.GetString("ReprintPrinterAutomatedDefault", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ReprintPrinterPrescription() As String
            Get
                Return ResourceManager.GetString("ReprintPrinterPrescription", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequestedBy() As String
            Get
                Return ResourceManager.GetString("RequestedBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequestedDateTime() As String
            Get
                Return ResourceManager.GetString("RequestedDateTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiredByDateTime() As String
            Get
                Return ResourceManager.GetString("RequiredByDateTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property RequiresWitness() As String
            Get
                Return ResourceManager.GetString("RequiresWitness", resourceCulture)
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

        Public Shared ReadOnly Property RestartDays() As String
            Get
                Return ResourceManager.GetString("RestartDays", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SaturdayClosingTime() As String
            Get
                Return ResourceManager.GetString("SaturdayClosingTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SaturdayOpeningTime() As String
            Get
                Return ResourceManager.GetString("SaturdayOpeningTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SecondsDuration() As String
            Get
                Return ResourceManager.GetString("SecondsDuration", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SendDispensaryEMailMessage() As String
            Get
                Return ResourceManager.GetString("SendDispensaryEMailMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SendDispensaryTextMessage() As String
            Get
                Return ResourceManager.GetString("SendDispensaryTextMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SendHL7ActivityChangeMessages() As String
            Get
                Return ResourceManager.GetString("SendHL7ActivityChangeMessages", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SendHL7StatusChangeMessages() As String
            Get
                Return ResourceManager.GetString("SendHL7StatusChangeMessages", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SendPatientEMailMessage() As String
            Get
                Return ResourceManager.GetString("SendPatientEMailMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SendPatientTextMessage() As String
            Get
                Return ResourceManager.GetString("SendPatientTextMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SendWardEMailMessage() As String
            Get
                Return ResourceManager.GetString("SendWardEMailMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SendWardTextMessage() As String
            Get
                Return ResourceManager.GetString("SendWardTextMessage", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowAddress() As String
            Get
                Return ResourceManager.GetString("ShowAddress", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowCostCentres() As String
            Get
                Return ResourceManager.GetString("ShowCostCentres", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowDOB() As String
            Get
                Return ResourceManager.GetString("ShowDOB", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowDoseFrequency() As String
            Get
                Return ResourceManager.GetString("ShowDoseFrequency", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowDoseUnits() As String
            Get
                Return ResourceManager.GetString("ShowDoseUnits", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowDrugs() As String
            Get
                Return ResourceManager.GetString("ShowDrugs", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowEMail() As String
            Get
                Return ResourceManager.GetString("ShowEMail", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowFamilyname() As String
            Get
                Return ResourceManager.GetString("ShowFamilyname", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowForename() As String
            Get
                Return ResourceManager.GetString("ShowForename", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowGender() As String
            Get
                Return ResourceManager.GetString("ShowGender", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowLocalID() As String
            Get
                Return ResourceManager.GetString("ShowLocalID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowMobile() As String
            Get
                Return ResourceManager.GetString("ShowMobile", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowNationalID() As String
            Get
                Return ResourceManager.GetString("ShowNationalID", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowOnErrorRecordings() As String
            Get
                Return ResourceManager.GetString("ShowOnErrorRecordings", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowOnHomepageStats() As String
            Get
                Return ResourceManager.GetString("ShowOnHomepageStats", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowOnLogin() As String
            Get
                Return ResourceManager.GetString("ShowOnLogin", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowPrescriptionIds() As String
            Get
                Return ResourceManager.GetString("ShowPrescriptionIds", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowProgressBar() As String
            Get
                Return ResourceManager.GetString("ShowProgressBar", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowRelatedBatches() As String
            Get
                Return ResourceManager.GetString("ShowRelatedBatches", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowRequestedDateTime() As String
            Get
                Return ResourceManager.GetString("ShowRequestedDateTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowTitle() As String
            Get
                Return ResourceManager.GetString("ShowTitle", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ShowVisitNumber() As String
            Get
                Return ResourceManager.GetString("ShowVisitNumber", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SingleDrug() As String
            Get
                Return ResourceManager.GetString("SingleDrug", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SortDirection() As String
            Get
                Return ResourceManager.GetString("SortDirection", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SplitMultiplePatients() As String
            Get
                Return ResourceManager.GetString("SplitMultiplePatients", resourceCulture)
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

        Public Shared ReadOnly Property Status() As String
            Get
                Return ResourceManager.GetString("Status", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property StatusCancelled() As String
            Get
                Return ResourceManager.GetString("StatusCancelled", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property StatusCollected() As String
            Get
                Return ResourceManager.GetString("StatusCollected", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property StatusComplete() As String
            Get
                Return ResourceManager.GetString("StatusComplete", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property StatusDelivered() As String
            Get
                Return ResourceManager.GetString("StatusDelivered", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property StatusIncomplete() As String
            Get
                Return ResourceManager.GetString("StatusIncomplete", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property StatusPending() As String
            Get
                Return ResourceManager.GetString("StatusPending", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property StatusSuspended() As String
            Get
                Return ResourceManager.GetString("StatusSuspended", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property StatusWaitingForCollection() As String
            Get
                Return ResourceManager.GetString("StatusWaitingForCollection", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property StatusWaitingForDelivery() As String
            Get
                Return ResourceManager.GetString("StatusWaitingForDelivery", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Strength() As String
            Get
                Return ResourceManager.GetString("Strength", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SundayClosingTime() As String
            Get
                Return ResourceManager.GetString("SundayClosingTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property SundayOpeningTime() As String
            Get
                Return ResourceManager.GetString("SundayOpeningTime", resourceCulture)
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

        Public Shared ReadOnly Property SuspensionTimelineText() As String
            Get
                Return ResourceManager.GetString("SuspensionTimelineText", resourceCulture)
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

        Public Shared ReadOnly Property TabIndex() As String
            Get
                Return ResourceManager.GetString("TabIndex", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TabStyle() As String
            Get
                Return ResourceManager.GetString("TabStyle", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TabStylesActivityReport() As String
            Get
                Return ResourceManager.GetString("TabStylesActivityReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TabStylesCDReport() As String
            Get
                Return ResourceManager.GetString("TabStylesCDReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TabStylesDeliveryDisplay() As String
            Get
                Return ResourceManager.GetString("TabStylesDeliveryDisplay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TabStylesDispensaryDisplay() As String
            Get
                Return ResourceManager.GetString("TabStylesDispensaryDisplay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TabStylesExternalDisplay() As String
            Get
                Return ResourceManager.GetString("TabStylesExternalDisplay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TabStylesMobileApp() As String
            Get
                Return ResourceManager.GetString("TabStylesMobileApp", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TabStylesOnScreenScanner() As String
            Get
                Return ResourceManager.GetString("TabStylesOnScreenScanner", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TabStylesReport() As String
            Get
                Return ResourceManager.GetString("TabStylesReport", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TabStylesStandard() As String
            Get
                Return ResourceManager.GetString("TabStylesStandard", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TabStylesTempReport() As String
            Get
                Return ResourceManager.GetString("TabStylesTempReport", resourceCulture)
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

        Public Shared ReadOnly Property TargetElapsedMins() As String
            Get
                Return ResourceManager.GetString("TargetElapsedMins", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TargetTimes() As String
            Get
                Return ResourceManager.GetString("TargetTimes", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ThursdayClosingTime() As String
            Get
                Return ResourceManager.GetString("ThursdayClosingTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ThursdayOpeningTime() As String
            Get
                Return ResourceManager.GetString("ThursdayOpeningTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TicketNo() As String
            Get
                Return ResourceManager.GetString("TicketNo", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Title() As String
            Get
                Return ResourceManager.GetString("Title", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ToFollowCreated() As String
            Get
                Return ResourceManager.GetString("ToFollowCreated", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Today() As String
            Get
                Return ResourceManager.GetString("Today", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TuesdayClosingTime() As String
            Get
                Return ResourceManager.GetString("TuesdayClosingTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property TuesdayOpeningTime() As String
            Get
                Return ResourceManager.GetString("TuesdayOpeningTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property Type() As String
            Get
                Return ResourceManager.GetString("Type", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UsedForCollection() As String
            Get
                Return ResourceManager.GetString("UsedForCollection", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property User() As String
            Get
                Return ResourceManager.GetString("User", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UserAuditFailedFormsLogin() As String
            Get
                Return ResourceManager.GetString("UserAuditFailedFormsLogin", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UserAuditFailedWindowsLogin() As String
            Get
                Return ResourceManager.GetString("UserAuditFailedWindowsLogin", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UserAuditFormsLogin() As String
            Get
                Return ResourceManager.GetString("UserAuditFormsLogin", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UserAuditLogout() As String
            Get
                Return ResourceManager.GetString("UserAuditLogout", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UserAuditWindowsLogin() As String
            Get
                Return ResourceManager.GetString("UserAuditWindowsLogin", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property UsingCDKeyHandovers() As String
            Get
                Return ResourceManager.GetString("UsingCDKeyHandovers", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property VisitNumber() As String
            Get
                Return ResourceManager.GetString("VisitNumber", resourceCulture)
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

        Public Shared ReadOnly Property WardGroupTime() As String
            Get
                Return ResourceManager.GetString("WardGroupTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WardStockList() As String
            Get
                Return ResourceManager.GetString("WardStockList", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WednesdayClosingTime() As String
            Get
                Return ResourceManager.GetString("WednesdayClosingTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WednesdayOpeningTime() As String
            Get
                Return ResourceManager.GetString("WednesdayOpeningTime", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WitnessPassword() As String
            Get
                Return ResourceManager.GetString("WitnessPassword", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property WitnessedBy() As String
            Get
                Return ResourceManager.GetString("WitnessedBy", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _10to11() As String
            Get
                Return ResourceManager.GetString("_10to11", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _11to12() As String
            Get
                Return ResourceManager.GetString("_11to12", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _12to13() As String
            Get
                Return ResourceManager.GetString("_12to13", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _13to14() As String
            Get
                Return ResourceManager.GetString("_13to14", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _14to15() As String
            Get
                Return ResourceManager.GetString("_14to15", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _15to16() As String
            Get
                Return ResourceManager.GetString("_15to16", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _16to17() As String
            Get
                Return ResourceManager.GetString("_16to17", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _17to18() As String
            Get
                Return ResourceManager.GetString("_17to18", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _18to00() As String
            Get
                Return ResourceManager.GetString("_18to00", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _8to9() As String
            Get
                Return ResourceManager.GetString("_8to9", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _9to10() As String
            Get
                Return ResourceManager.GetString("_9to10", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _And() As String
            Get
                Return ResourceManager.GetString("_And", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _At() As String
            Get
                Return ResourceManager.GetString("_At", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property _DateTime() As String
            Get
                Return ResourceManager.GetString("_DateTime", resourceCulture)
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

        Public Shared ReadOnly Property _On() As String
            Get
                Return ResourceManager.GetString("_On", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property dispensaryCloseDelay() As String
            Get
                Return ResourceManager.GetString("dispensaryCloseDelay", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ePrescribeStartTypeAlways() As String
            Get
                Return ResourceManager.GetString("ePrescribeStartTypeAlways", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ePrescribeStartTypeIfDispensaryIsOpen() As String
            Get
                Return ResourceManager.GetString("ePrescribeStartTypeIfDispensaryIsOpen", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property ePrescribeStartTypeNever() As String
            Get
                Return ResourceManager.GetString("ePrescribeStartTypeNever", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property noOfDosesDispensed() As String
            Get
                Return ResourceManager.GetString("noOfDosesDispensed", resourceCulture)
            End Get
        End Property

        Public Shared ReadOnly Property requiresPassword() As String
            Get
                Return ResourceManager.GetString("requiresPassword", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
