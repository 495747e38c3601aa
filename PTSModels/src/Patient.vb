Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Runtime.Serialization
Imports Newtonsoft.Json

''' <summary>
''' Holds one patient on a prescription, with validation and display attributes, and is serialized
''' through DataContract, where only DataMember properties travel. The name properties build display
''' strings from title, names and date of birth. The two description properties read labels from
''' application settings through a new ApplicationDbContext. The item counts come from the Drugs
''' list whenever it has entries and fall back to stored values only when it is empty or Nothing, so
''' Drugs should be filled before the counts are read for validation or display.
''' </summary>
<DataContract()>
Public Class Patient
    ''' <summary>
    ''' FullName and FullNameNoDOB print the member name through ToString, not the Display name, so
    ''' renaming a member changes both the shown name and the JSON text of Title.
    ''' </summary>
    Public Enum Titles
        ''' <summary>
        ''' Unknown is 0, the enum default, so a patient built without running the constructor still
        ''' reads Unknown.
        ''' </summary>
        <Display(Name:="Unknown")> Unknown = 0
        <Display(Name:="Ms")> Ms
        <Display(Name:="Miss")> Miss
        <Display(Name:="Mrs")> Mrs
        <Display(Name:="Mr")> Mr
        <Display(Name:="Mx")> Mx
        <Display(Name:="Master")> Master
        <Display(Name:="Other")> Other
    End Enum
    Public Enum Genders
        ''' <summary>
        ''' Genders uses the same zero default, and the later members follow in order: Male 1,
        ''' Female 2, Other 3.
        ''' </summary>
        <Display(Name:="Unknown")> Unknown = 0
        <Display(Name:="Male")> Male
        <Display(Name:="Female")> Female
        <Display(Name:="Other")> Other
    End Enum
    ''' <summary>
    ''' Strings start empty and Drugs starts as an empty list, so the counts and names below work on
    ''' a fresh patient. Both item counts start at 1.
    ''' </summary>
    Public Sub New()
        NationalID = ""
        LocalID = ""
        Title = Titles.Unknown
        Forename = ""
        FamilyName = ""
        Gender = Genders.Unknown
        Mobile = ""
        EMail = ""
        Address = ""
        ' With an empty Drugs list the count getters return these stored values, so a fresh
        ' patient reports one item and one dispensed, and 1 also passes the Range(1, 1000) check
        ' on NoOfItems.
        _noOfItems = 1
        _noOfItemsDispensed = 1
        Drugs = New List(Of PatientDrug)
    End Sub
    <DataMember()>
    <Display(Name:="Patient", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property PatientID As Integer

    <DataMember()>
    <Display(Name:="Prescription", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property PrescriptionId As Integer

    <DataMember()>
    <Display(Name:="NationalID", ResourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(100, ErrorMessage:="The field National ID can be a maximum of 100 characters long.")>
    <NHSNoIsValid>
    Public Property NationalID As String

    <DataMember()>
    <Display(Name:="LocalID", ResourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(100, ErrorMessage:="The field Local ID can be a maximum of 100 characters long.")>
    Public Property LocalID As String

    ''' <summary>
    ''' This property is not a DataMember, and the class opts in through DataContract, so
    ''' serializers skip it and never open a context while writing a patient.
    ''' </summary>
    <NotMapped>
    Public ReadOnly Property NationalIDDescription As String
        Get
            ' Each read opens a new context and looks up the setting. If the lookup throws, the
            ' fixed label is used instead.
            Using AppDbContext As New ApplicationDbContext
                Try

                    Return AppDbContext.GetAppSetting("NATIONALID")
                Catch ex As Exception

                    Return "NationalID"
                End Try
            End Using
        End Get
    End Property
    <NotMapped>
    Public ReadOnly Property LocalIDDescription As String
        Get
            ' This follows the same pattern as NationalIDDescription with the LOCALID key, and
            ' each read costs a new context, so read it once when labelling many patients.
            Using AppDbContext As New ApplicationDbContext
                Try
                    Return AppDbContext.GetAppSetting("LOCALID")
                Catch ex As Exception
                    Return "LocalID"
                End Try
            End Using
        End Get
    End Property
    ''' <summary>
    ''' JSON carries the member name, for example "Mrs" instead of 3, so reordering members leaves
    ''' JSON intact but renaming one breaks reading text written earlier.
    ''' </summary>
    <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    <DataMember()>
    <Display(Name:="Title", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Title As Titles

    <DataMember()>
    <Display(Name:="Forename", ResourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(100, ErrorMessage:="The field Forename can be a maximum of 100 characters long.")>
    Public Property Forename As String

    <DataMember()>
    <Display(Name:="FamilyName", ResourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(100, ErrorMessage:="The field Surname can be a maximum of 100 characters long.")>
    Public Property FamilyName As String

    ''' <summary>
    ''' Builds title, forename, family name, then date of birth, separated by single spaces. Unknown
    ''' and Other titles are left out. Example: Mrs, "A", "B", 5 March 1980 gives "Mrs A B
    ''' 05/03/1980".
    ''' </summary>
    <NotMapped>
    <Display(Name:="FullName", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public ReadOnly Property FullName As String
        Get
            Dim strOutput As String = ""
            If Not IsNothing(Title) Then
                If (Title <> Titles.Other) And (Title <> Titles.Unknown) Then
                    ' This yields the member name, so Titles.Mr gives "Mr".
                    strOutput += Title.ToString
                End If
            End If
            ' A part gets a leading space only if text already exists, so with an Unknown title
            ' and Forename "A" the result starts with "A" and no space.
            If Not IsNothing(Forename) Then strOutput += IIf(strOutput = "", Forename, " " + Forename)
            If Not IsNothing(FamilyName) Then strOutput += IIf(strOutput = "", FamilyName, " " + FamilyName)
            ' In the custom format, "/" is the current culture's date separator.
            If Not IsNothing(DOB) Then strOutput += IIf(strOutput = "", DOB.Value.ToString("dd/MM/yyyy"), " " + DOB.Value.ToString("dd/MM/yyyy"))
            Return strOutput
        End Get
    End Property
    ''' <summary>
    ''' Same as FullName without the date of birth.
    ''' </summary>
    <NotMapped>
    Public ReadOnly Property FullNameNoDOB As String
        Get
            ' These steps repeat FullName line for line, so any change to name formatting there
            ' must be made here as well.
            Dim strOutput As String = ""
            If Not IsNothing(Title) Then
                If (Title <> Titles.Other) And (Title <> Titles.Unknown) Then
                    strOutput += Title.ToString
                End If
            End If
            If Not IsNothing(Forename) Then strOutput += IIf(strOutput = "", Forename, " " + Forename)
            If Not IsNothing(FamilyName) Then strOutput += IIf(strOutput = "", FamilyName, " " + FamilyName)
            Return strOutput
        End Get
    End Property
    <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    <DataMember()>
    <Display(Name:="Gender", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Gender As Genders

    <DataMember()>
    <Display(Name:="Mobile", ResourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(100, ErrorMessage:="The field Mobile can be a maximum of 100 characters long.")>
    <Phone>
    Public Property Mobile As String

    <DataMember()>
    <Display(Name:="EMail", ResourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(100, ErrorMessage:="The field E-Mail can be a maximum of 100 characters long.")>
    <EmailAddress>
    Public Property EMail As String

    <DataMember()>
    <Display(Name:="DOB", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property DOB As Date?

    <DataMember()>
    <Display(Name:="Address", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Address As String

    ''' <summary>
    ''' This is not a DataMember, so its value is serialized and restored only through NoOfItems,
    ''' whose getter and setter decide when it is used.
    ''' </summary>
    Private Property _noOfItems As Integer

    ''' <summary>
    ''' Range validation reads this getter, so once drugs exist it checks their count, not the
    ''' stored value.
    ''' </summary>
    <Display(Name:="NoOfItems", ResourceType:=GetType(My.Resources.DisplayResources))>
    <Range(1, 1000)>
    <DataMember()>
    Public Property NoOfItems As Integer
        Get
            ' A non-empty Drugs list always wins. The stored value is used only when there are no
            ' drugs.
            If Not IsNothing(Drugs) Then
                If Drugs.Count > 0 Then
                    ' For example, three drugs with a stored value of 1 give 3, while an empty
                    ' list with a stored value of 5 gives 5.
                    Return Drugs.Count
                Else
                    Return _noOfItems
                End If
            Else
                ' Drugs is Nothing when DataContract deserialization skips the constructor and the
                ' payload has no Drugs. The stored value is then returned, and it is 0 unless
                ' NoOfItems was also set.
                Return _noOfItems
            End If
        End Get
        Set(ByVal value As Integer)
            ' When drugs exist, the assigned value is ignored and the drug count is stored
            ' instead.
            If Not IsNothing(Drugs) Then
                If Drugs.Count > 0 Then
                    ' For example, assigning 7 while two drugs exist stores 2.
                    _noOfItems = Drugs.Count
                Else
                    _noOfItems = value
                End If
            Else
                _noOfItems = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Like _noOfItems, this is reached only through its public property.
    ''' </summary>
    Private Property _noOfItemsDispensed As Integer

    <Display(Name:="NoDispensed", ResourceType:=GetType(My.Resources.DisplayResources))>
    <Range(0, 1000)>
    <DataMember()>
    Public Property NoOfItemsDispensed As Integer
        Get
            If Not IsNothing(Drugs) Then
                ' Counts drugs with a dispensed amount above zero.
                Dim YY As Integer = (From cls As PatientDrug In Drugs Where cls.NoOfDosesDispensed > 0 Select cls).Count
                If YY > 0 Then
                    Return YY
                ElseIf Drugs.Count > 0 Then
                    Return 0
                Else
                    ' Only an empty list falls back to the stored value, which is 1 on a fresh
                    ' patient.
                    Return _noOfItemsDispensed
                End If
            Else
                Return _noOfItemsDispensed
            End If
        End Get
        Set(ByVal value As Integer)
            If Not IsNothing(Drugs) Then
                If Drugs.Count > 0 Then
                    ' This uses the same filter as the getter, so the assigned value is discarded
                    ' whenever drugs exist.
                    _noOfItemsDispensed = (From cls As PatientDrug In Drugs Where cls.NoOfDosesDispensed > 0 Select cls).Count
                Else
                    _noOfItemsDispensed = value
                End If
            Else
                _noOfItemsDispensed = value
            End If
        End Set
    End Property


    <DataMember()>
    <Display(Name:="VisitNumber", ResourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(50, ErrorMessage:="The field VisitNumber can be a maximum of 100 characters long.")>
    Public Property VisitNumber As String

    <DataMember()>
    <Display(Name:="CostCentre", ResourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(10)>
    Public Property CostCentreID As String

    ''' <summary>
    ''' Prescription and CostCentre are not DataMembers, so DataContract serialization leaves them
    ''' out.
    ''' </summary>
    Public Overridable Property Prescription As Prescription

    ''' <summary>
    ''' Both count properties read this list on every access, and setting it to Nothing or an empty
    ''' list switches them back to their stored values.
    ''' </summary>
    <DataMember()>
    Public Overridable Property Drugs As List(Of PatientDrug)

    <Display(Name:="CostCentre", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Overridable Property CostCentre As CostCentre


End Class
