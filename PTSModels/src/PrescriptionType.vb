' Holds the settings for one prescription type and the rules for checking them. Required,
' MaxLength and Range attributes set the limits that data-annotation validation enforces. Display
' attributes take most labels from the DisplayResources resource class, and UIHint names the
' editor template to use. Property initializers give every new instance its starting values. The
' nested enums define the choices for several settings, and LabelPrinterStatusValues turns one of
' them into key and label pairs for pick lists.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

Public Class PrescriptionType
    ''' <summary>
    ''' Has no validation attributes, so validation accepts any integer here, including zero.
    ''' </summary>
    Property PrescriptionTypeID As Integer

    ''' <summary>
    ''' Required rejects Nothing and, by default, empty or whitespace-only text before MaxLength is
    ''' checked, so a blank description fails Required rather than the 100-character limit.
    ''' </summary>
    <Required>
    <MaxLength(100, ErrorMessage:="The field Description can be a maximum of 100 characters long.")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="Description")>
    Public Property Description As String

    <Required>
    <MaxLength(10, ErrorMessage:="The field Abbreviation can be a maximum of 10 characters long.")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="Abbreviation")>
    Public Property Abbreviation As String

    ''' <summary>
    ''' The "Item" default lets a new instance pass Required with no input. The Display key is
    ''' "DescriptionOfItems", not the property name, so that key must exist in the resources.
    ''' </summary>
    <Required>
    <MaxLength(50, ErrorMessage:="The field Items Desc. can be a maximum of 50 characters long.")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="DescriptionOfItems")>
    Public Property ItemsDescription As String = "Item"

    ''' <summary>
    ''' No Range applies, so zero or negative minutes pass validation. The defaults give a
    ''' 120-minute completion target and a 180-minute delivery target, one hour later.
    ''' </summary>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="TargetCompletionTime")>
    Public Property TargetCompletionMins As Integer = 120

    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="TargetDeliveryTime")>
    Public Property TargetDeliveryMins As Integer = 180

    ''' <summary>
    ''' Range is inclusive, so 0 through 10 labels pass and 11 fails. The default is one label.
    ''' </summary>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="PrintLabels")>
    <Range(0, 10)>
    Public Property PrintLabels As Integer = 1

    ''' <summary>
    ''' StringEnumConverter writes the member name, such as "CDForm", instead of 1, so renaming a
    ''' LabelStyles member changes the JSON and stops older JSON text from reading back.
    ''' </summary>
    <Newtonsoft.Json.JsonConverterAttribute(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="LabelStyle")>
    Public Property LabelStyle As LabelStyles = LabelStyles.Normal

    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="PrintTickets")>
    <Range(0, 10)>
    Public Property PrintTickets As Integer = 0

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="RecordCollection")>
    Public Property RecordCollection As Boolean = False

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="RecordDelivery")>
    Public Property RecordDelivery As Boolean = False

    ''' <summary>
    ''' Range allows 0 through 20 inclusive, and the default of 1 is inside it.
    ''' </summary>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="NoOfPatientsForBookingIn")>
    <Range(0, 20)>
    Public Property NoOfPatientsForBookingIn As Integer = 1

    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="SplitMultiplePatients")>
    Public Property SplitMultiplePatients As Boolean = False


    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowNationalID")>
    Public Property ShowNationalID As Boolean = False

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowLocalID")>
    Public Property ShowLocalID As Boolean = True

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowVisitNumber")>
    Public Property ShowVisitNumber As Boolean = False


    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowTitle")>
    Public Property ShowTitle As Boolean = True

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowForename")>
    Public Property ShowForename As Boolean = True

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowFamilyname")>
    Public Property ShowFamilyname As Boolean = True

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowGender")>
    Public Property ShowGender As Boolean = False

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowDOB")>
    Public Property ShowDOB As Boolean = False

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowMobile")>
    Public Property ShowMobile As Boolean = False

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowEMail")>
    Public Property ShowEMail As Boolean = False

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowAddress")>
    Public Property ShowAddress As Boolean = False

    ''' <summary>
    ''' Holds one of three DrugEntry values, written to JSON by name. The default is NoDrug.
    ''' </summary>
    <Newtonsoft.Json.JsonConverterAttribute(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowDrugs")>
    Public Property ShowDrugs As DrugEntry = DrugEntry.NoDrug

    ''' <summary>
    ''' Has no StringEnumConverter, so Newtonsoft writes this as its number (WardDrugList becomes
    ''' 3), and renumbering DrugSourceLists changes what stored JSON means.
    ''' </summary>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="DrugSourceList")>
    Public Property DrugSourceList As DrugSourceLists = DrugSourceLists.DrugsTable

    ''' <summary>
    ''' The label is literal text, not a resource key, so it is not localised. As with
    ''' DrugSourceList, JSON holds the number: Both is written as 2.
    ''' </summary>
    <Display(Name:="Stock or Non-Stock?")>
    Public Property DrugStockType As WardDrugStocks = WardDrugStocks.Both

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowDoseUnits")>
    Public Property ShowDoseUnits As Boolean = False

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowDoseFrequency")>
    Public Property ShowDoseFrequency As Boolean = False

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowRequestedDateTime")>
    Public Property ShowRequestedDateTime As Boolean = False

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowCostCentres")>
    Public Property ShowCostCentres As Boolean = False

    <Newtonsoft.Json.JsonConverterAttribute(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="AmberMethod")>
    Public Property AmberMethod As AmberMethodologies = AmberMethodologies.PercentageOftarget

    ''' <summary>
    ''' How this number is read depends on AmberMethod. No Range applies, so a value above 100
    ''' passes validation even under PercentageOftarget.
    ''' </summary>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="AmberNumber")>
    Public Property AmberNumber As Integer = 75

    ''' <summary>
    ''' Has no initializer, so a new instance starts with False, as do the two HL7 flags below.
    ''' </summary>
    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="Active")>
    Public Property Active As Boolean


    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="SendHL7StatusChangeMessages")>
    Public Property SendHL7StatusChangeMessages As Boolean


    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="SendHL7ActivityChangeMessages")>
    Public Property SendHL7ActivityChangeMessages As Boolean


    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="RestartDays")>
    Public Property RestartDays As Integer = 0

    ''' <summary>
    ''' Only a length limit applies, so Nothing passes, and so does any text of up to six
    ''' characters.
    ''' </summary>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="PrescriptionTypeColour")>
    <MaxLength(6)>
    Public Property Colour As String

    ''' <summary>
    ''' Optional, with a limit of 15 characters; the default MaxLength error message is used because
    ''' none is given.
    ''' </summary>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="PublicStatusCheckSecurityField")>
    <MaxLength(15)>
    Public Property PublicStatusCheckSecurityField As String

    <Newtonsoft.Json.JsonConverterAttribute(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="EPrescribeStartType")>
    Public Property EPrescribeStartType As EPrescribeStartTypes = EPrescribeStartTypes.IfDispensaryIsOpen


    ''' <summary>
    ''' This is nullable, so Nothing means no status and is written to JSON as null. Because
    ''' LabelPrintStatus is a Flags enum, combined values are allowed: Complete Or Collected is 12
    ''' and is written as "Complete, Collected".
    ''' </summary>
    <Newtonsoft.Json.JsonConverterAttribute(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="PrintLabelStatus")>
    Public Property PrintLabelStatus As LabelPrintStatus? = LabelPrintStatus.Incomplete

    <Newtonsoft.Json.JsonConverterAttribute(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ReprintLabelPrinter")>
    Public Property ReprintLabelPrinter As ReprintPrinters = ReprintPrinters.AutomatedDefault

    ''' <summary>
    ''' A Boolean always has a value, so Required cannot fail here, and a new instance holds False.
    ''' </summary>
    <Required>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ShowOnHomepageStats")>
    Public Property ShowOnHomepageStats As Boolean

    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="RecalculateTargetCompletionTimeOnStart")>
    Public Property RecalculateTargetCompletionTimeOnStart As Boolean


    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="IsRegimen")>
    Public Property isRegimen As Boolean = False

    <UIHint("YesNo")>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="requiresPassword")>
    Public Property requiresPassword As Boolean = False

    ''' <summary>
    ''' The Display key "dispensaryCloseDelay" differs from the property name. There is no
    ''' initializer, so the value starts at 0.
    ''' </summary>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="dispensaryCloseDelay")>
    Public Property dispensaryCloseNotesDelay As Integer

    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="RenrarioIntegration")>
    Public Property RenrarioIntegration As Boolean = False

    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ExcludeFromGroupCollection")>
    Public Property ExcludeFromGroupCollection As Boolean = False

    ''' <summary>
    ''' The default combines eleven ControlledDrugCategory members with Or. Any category later added
    ''' to that enum is left out of new instances unless it is also added here.
    ''' </summary>
    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ApplicableSchedules")>
    Public Property ApplicableSchedules As Drug.ControlledDrugCategory = Drug.ControlledDrugCategory.No_controlled_drug_status Or Drug.ControlledDrugCategory.Schedule_1_CD_Lic Or Drug.ControlledDrugCategory.Schedule_2_CD Or Drug.ControlledDrugCategory.Schedule_2_CD_Exempt_Safe_Custody Or Drug.ControlledDrugCategory.Schedule_3_CD_No_Register Or Drug.ControlledDrugCategory.Schedule_3_CD_No_Register_Exempt_Safe_Custody Or Drug.ControlledDrugCategory.Schedule_3_CD_No_Register_Phenobarbital Or Drug.ControlledDrugCategory.Schedule_3_CD_No_Register_Temazepam Or Drug.ControlledDrugCategory.Schedule_4_CD_Anab Or Drug.ControlledDrugCategory.Schedule_4_CD_Benz Or Drug.ControlledDrugCategory.Schedule_5_CD_Inv

    <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="RepeatFrequency")>
    Public Property RepeatFrequency As Integer = 0

    ''' <summary>
    ''' The numbers are set explicitly (0 to 2). EPrescribeStartType is written to JSON by name, so
    ''' renaming a member matters more there than renumbering it.
    ''' </summary>
    Public Enum EPrescribeStartTypes
        <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ePrescribeStartTypeNever")>
        Never = 0
        <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ePrescribeStartTypeIfDispensaryIsOpen")>
        IfDispensaryIsOpen = 1
        <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ePrescribeStartTypeAlways")>
        Always = 2
    End Enum

    ''' <summary>
    ''' Each member is a distinct power of two, from 1 to 16, so every combination has its own sum;
    ''' for example, Pending Or Complete is 5. No member has the value 0, so a zero value has no
    ''' name.
    ''' </summary>
    <Flags>
    Public Enum LabelPrintStatus
        <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="StatusPending")>
        Pending = 1
        <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="StatusIncomplete")>
        Incomplete = 2
        <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="StatusComplete")>
        Complete = 4
        <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="StatusCollected")>
        Collected = 8
        <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ToFollowCreated")>
        ToFollowCreation = 16
    End Enum

    ''' <summary>
    ''' Builds a new list on each call from the members that Enum.GetValues returns: the five named
    ''' values, in numeric order from Pending to ToFollowCreation, and never combinations. The Key
    ''' is the boxed enum value, and the Value is the text that PTSHelpers.GetDisplayName1 returns
    ''' for it. The method reads no instance state.
    ''' </summary>
    Public Function LabelPrinterStatusValues() As List(Of DictionaryEntry)
        Dim statuses As New List(Of DictionaryEntry)

        For Each value As LabelPrintStatus In [Enum].GetValues(GetType(LabelPrintStatus))

            statuses.Add(New DictionaryEntry With {.Key = value, .Value = PTSHelpers.GetDisplayName1(value)})
        Next
        Return statuses
    End Function

    ''' <summary>
    ''' Used by ReprintLabelPrinter, which is written to JSON by name. The default for new instances
    ''' is AutomatedDefault (1).
    ''' </summary>
    Public Enum ReprintPrinters
        <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ReprintPrinterPrescription")>
        PrescriptionPrinter = 0
        <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="ReprintPrinterAutomatedDefault")>
        AutomatedDefault = 1
    End Enum

    ''' <summary>
    ''' The labels are fixed English text with no resource lookup. Both (2) is the default for
    ''' DrugStockType.
    ''' </summary>
    Public Enum WardDrugStocks
        <Display(Name:="Non-Stock")>
        NonStock = 0
        <Display(Name:="Stock")>
        Stock = 1
        <Display(Name:="Stock and Non-Stock")>
        Both = 2
    End Enum


    Public Enum DrugEntry
        <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="NoDrug")>
        NoDrug = 0
        <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="SingleDrug")>
        SingleDrug = 1
        <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="MultipleDrugs")>
        MultipleDrugs = 2
    End Enum
    ''' <summary>
    ''' Chooses how AmberNumber is read. The names are written to JSON, so PercentageOftarget keeps
    ''' its lowercase "t" in serialized form.
    ''' </summary>
    Public Enum AmberMethodologies
        <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="AmberMethodPercent")>
        PercentageOftarget = 0
        <Display(ResourceType:=GetType(My.Resources.DisplayResources), Name:="AmberMethodMins")>
        MinutesUntilTarget = 1
    End Enum

    ''' <summary>
    ''' The numbers do not follow the order in which the labels appear. WardStockListNoStockCheck
    ''' takes 4 after WardDrugList, so adding a new member safely means using a new number, not
    ''' reusing one.
    ''' </summary>
    Public Enum DrugSourceLists
        <Display(Name:="All Drugs")>
        DrugsTable = 0
        <Display(Name:="CD Register - Check Disp. Stock")>
        WardStockList = 1
        <Display(Name:="Dispensary Drug List")>
        DispensaryStockList = 2
        <Display(Name:="Ward Drug list")>
        WardDrugList = 3
        <Display(Name:="CD Register - Don't check Disp. Stock")>
        WardStockListNoStockCheck = 4
    End Enum

    ''' <summary>
    ''' The labels are fixed text, not resource keys. The numeric values are not written to JSON,
    ''' because LabelStyle uses StringEnumConverter.
    ''' </summary>
    Public Enum LabelStyles
        <Display(Name:="Normal Barcode Labels (3.8 cm x 7.6 cm)")>
        Normal = 0
        <Display(Name:="CD Form (A4)")>
        CDForm = 1
        <Display(Name:="Stores Barcode Labels (1/item) (3.8 cm x 7.6 cm)")>
        Stores = 2
        <Display(Name:="Requisition Form (A4)")>
        ReqForm = 3
    End Enum
    ''' <summary>
    ''' These four collections have no initializer, so on a new instance they are Nothing until they
    ''' are assigned. Code must check for Nothing before adding to them.
    ''' </summary>
    Public Overridable Property Dispensaries As List(Of Dispensary)
    Public Overridable Property PrescriptionTypeNotes As List(Of PrescriptionTypeNote)
    Public Overridable Property EPrescribeOrderTypeMappings As List(Of EPrescribeOrderTypeMapping)
    Public Overridable Property PrescriptionTypeScanningSequences As List(Of PrescriptionTypeScanningSequence)
    ''' <summary>
    ''' JsonIgnore leaves this collection out of JSON in both directions, so role permissions are
    ''' never written out or read in. It starts as an empty list, not Nothing.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public Overridable Property PrescriptionTypeRolePermissions As List(Of PrescriptionTypeRolePermission) = New List(Of PrescriptionTypeRolePermission)
    ''' <summary>
    ''' Starts as an empty list, so new instances can add bags without a Nothing check.
    ''' </summary>
    Public Overridable Property Bags As List(Of Bag) = New List(Of Bag)

End Class
