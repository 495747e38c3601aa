' Carries one patient's details for a booking-in, pairing most fields with a Show flag that says
' whether to display it, and linking to the booking and to a list of PatientDrugViewModel lines.
' FullName builds a display name from the title and names on each read. Both item counts come from
' the drug list whenever it has entries and fall back to stored values otherwise, so a value set
' on a patient with drug lines is replaced by the derived count.
Imports System.ComponentModel.DataAnnotations

Public Class PatientViewModel
#Region "Properties"
    Public Property PatientViewModelID As Guid = Guid.NewGuid()
    <Required>
    Public Property BookingInViewModelID As Guid

    Public Property PatientDescription As String = My.Resources.DisplayResources.Patient
   
    <Display(Name:="NationalID", ResourceType:=GetType(My.Resources.DisplayResources)), NHSNoIsValid>
    Public Property NationalID As String = ""

    Public Property ShowNationalID As Boolean = False
    Public Property NationalIDDescription As String = "National ID" ' Use this parameter to change the text label for the UK NHS Number for other countries

    <Display(Name:="LocalID", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property LocalID As String = ""
    Public Property ShowLocalID As Boolean = True
    Public Property LocalIDDescription As String = "Local ID" ' Use this parameter to change the text label for the Local ID for other countries

    <Display(Name:="Title", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Title As Titles = Titles.Unknown
    Public Property ShowTitle As Boolean = False
    Public Property ShowForename As Boolean = True
    Public Property ShowFamilyname As Boolean = True

    <Display(Name:="Forename", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Forename As String = ""

    <Display(Name:="FamilyName", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property FamilyName As String = ""

    <Display(Name:="FullName", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public ReadOnly Property FullName As String
        Get
            ' Title is an enum and never Nothing, so this always yields the enum member's name.
            ' The IsNothing checks on the name fields turn a Nothing string into "" before
            ' concatenation.
            Dim tTitleStr As String = IIf(IsNothing(Title), "", Title.ToString)
            Dim tForename As String = IIf(IsNothing(Forename), "", Forename)
            Dim tFamilyName As String = IIf(IsNothing(FamilyName), "", FamilyName)
            ' Unknown and Other are placeholder titles, so they are dropped rather than printed in
            ' front of the name.
            Select Case tTitleStr
                Case "Unknown"
                    tTitleStr = ""

                Case "Other"
                    tTitleStr = ""
            End Select

            ' LTrim only strips leading spaces, which covers a blank title: Unknown, "Ann", "Lee"
            ' gives " Ann Lee" and then "Ann Lee". Inner and trailing gaps remain, so Mr with a
            ' blank forename gives "Mr  Lee".
            Return LTrim(tTitleStr & " " & tForename & " " & tFamilyName)

        End Get
    End Property

    <Display(Name:="Gender", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Gender As Genders = Genders.Unknown
    Public Property ShowGender As Boolean = False
    <Phone>
    <Display(Name:="Mobile", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Mobile As String = ""
    Public Property ShowMobile As Boolean = False
    <EmailAddress>
    <Display(Name:="EMail", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property EMail As String = ""
    Public Property ShowEMail As Boolean = False
    <Display(Name:="Address", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Address As String = ""
    Public Property ShowAddress As Boolean = False
    <Display(Name:="DOB", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property DOB As Date? = Nothing
    Public Property ShowDOB As Boolean = False

    Public Property ShowDrugs As PrescriptionType.DrugEntry = PrescriptionType.DrugEntry.NoDrug

    Public Property ItemsDescription As String = "Items"
    <Display(Name:="VisitNumber", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property VisitNumber As String = ""
    Public Property ShowVisitNumber As Boolean = False

    <Display(Name:="CostCentre", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property CostCentre As String = ""
    Public Property ShowCostCentre As Boolean = False

    Public Property isRegimen As Boolean = False
    ''' <summary>
    ''' Fallback item count, defaulting to 1. It is read only while Drugs is Nothing or empty.
    ''' </summary>
    Private Property _noOfItems As Integer = 1

    <NoOfItemsIsValid>
    <Range(1, 1000)>
    <Display(Name:="NoOfItems", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property NoOfItems As Integer
        Get
            ' Once drug lines exist, the count is simply their number. For example, three lines
            ' give 3 whatever was stored or set.
            If Not IsNothing(Drugs) Then
                If Drugs.Count > 0 Then
                    Return Drugs.Count
                Else
                    Return _noOfItems
                End If
            Else
                Return _noOfItems
            End If
        End Get
        Set(value As Integer)
            ' With drug lines present, the incoming value is discarded and the stored count is
            ' re-synced to the line count, so setting can never contradict the list.
            If Not IsNothing(Drugs) Then
                If Drugs.Count > 0 Then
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
    ''' Fallback dispensed count, defaulting to 1. It is used only while there are no drug lines to
    ''' count.
    ''' </summary>
    Private Property _noOfItemsDispensed As Integer = 1
    <NoOfItemsIsValid>
    <Range(0, 1000)>
    <Display(Name:="NoDispensed", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property NoOfItemsDispensed As Integer
        Get
            If Not IsNothing(Drugs) Then
                ' Counts the lines with a dispensed dose above zero. A Nothing dose compares to
                ' Nothing, which the Where clause treats as false. For example, lines dispensing
                ' 2, 0 and Nothing give 1.
                Dim itemsNo As Integer = (From d In Drugs
                                          Where d.NoOfDosesDispensed > 0).Count
                If itemsNo > 0 Then

                    Return itemsNo
                ElseIf CInt(Drugs.Count) > 0 Then
                    Return 0
                Else
                    Return _noOfItemsDispensed
                End If

            Else
                Return _noOfItemsDispensed
            End If

        End Get
        Set(value As Integer)
            If Not IsNothing(Drugs) Then
                If CInt(Drugs.Count) > 0 Then
                    ' Recomputes the stored value from the lines using the getter's rule, ignoring
                    ' the value passed in.
                    _noOfItemsDispensed = (From d In Drugs
                                           Where d.NoOfDosesDispensed > 0).Count
                Else
                    _noOfItemsDispensed = value
                End If
            Else
                _noOfItemsDispensed = value
            End If
        End Set
    End Property

    Public Property ShowPatientNo As Boolean = False
    Public Enum Duplicates
        NotADuplicate
        DuplicateSameType
        DuplicateDifferentType
        MultipleDuplicates
    End Enum

    ''' <summary>
    ''' Every new patient starts as not a duplicate.
    ''' </summary>
    Public Property Duplicate As Duplicates = Duplicates.NotADuplicate
#End Region
#Region "Foreign Keys"
    Public Overridable Property BookingInViewModel As BookingInViewModel

    <Display(Name:="Drugs", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Overridable Property Drugs As List(Of PatientDrugViewModel)
#End Region
#Region "Enums"
    Public Enum Genders
        Unknown
        Male
        Female
        Other
    End Enum

    Public Enum Types
        LocalID
        NationalID
    End Enum

    Public Enum Titles
        Unknown
        Ms
        Miss
        Mrs
        Mr
        Mx
        Master
        Other
    End Enum

#End Region
End Class
