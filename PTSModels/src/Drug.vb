' Drug entity with defaults for new records, a display rule for dose units and a formulary class
' derived from keywords in the description and dose units. ControlledDrugCategory is a flags enum,
' so categories can be combined into one value, and GTINs holds the drug's barcodes.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

Public Class Drug

    ''' <summary>
    ''' New drugs start not discontinued, with no controlled status, two minimum doses, empty
    ''' strength and dose units, a witness required and an empty GTIN list.
    ''' </summary>
    Sub New()
        Me.Discontinued = False
        Me.ControlledDrug = ControlledDrugCategory.No_controlled_drug_status
        Me._DoseUnits = ""
        Me.MinDoses = 2
        Me.Strength = ""
        Me.RequiresWitness = True
        GTINs = New List(Of GTIN)
    End Sub

    ''' <summary>
    ''' The key is supplied by the caller, not generated by the database.
    ''' </summary>
    <DatabaseGenerated(DatabaseGeneratedOption.None)>
    <MaxLength(100)>
    Property DrugID() As String

    <Required()>
    <Display(Name:="Description", ResourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(150, ErrorMessage:="The field Description can be a maximum of 150 characters long.")>
    Property Description() As String

    <Required>
    <Display(Name:="Discontinued", ResourceType:=GetType(My.Resources.DisplayResources))>
    Property Discontinued() As Boolean

    <Required>
    <Display(Name:="ControlledDrug", ResourceType:=GetType(My.Resources.DisplayResources))>
    <Newtonsoft.Json.JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Property ControlledDrug() As ControlledDrugCategory

    ''' <summary>
    ''' Backing value for DoseUnits; NotMapped keeps it out of the schema, while the public
    ''' DoseUnits property carries the stored column.
    ''' </summary>
    <NotMapped>
    Private Property _DoseUnits() As String

    <Display(Name:="DoseUnits", ResourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(50)>
    Public Property DoseUnits() As String
        Get
            ' Reading strips a leading "x ", so "x tablets" reads as "tablets"; Nothing reads as
            ' "Doses".
            Try
                If Not IsNothing(_DoseUnits) Then
                    If _DoseUnits.StartsWith("x ") Then
                        Return Mid(_DoseUnits, 3)
                    Else
                        Return _DoseUnits
                    End If
                Else
                    Return "Doses"
                End If
            Catch ex As Exception
                Return ""
            End Try

        End Get
        Set(value As String)
            _DoseUnits = value

        End Set
    End Property

    <Display(Name:="MinDoses", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property MinDoses() As Decimal

    <Display(Name:="Strength", ResourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(50)>
    Public Property Strength() As String

    <Required>
    <Display(Name:="RequiresWitness", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property RequiresWitness() As Boolean

    <Display(Name:="Formulary", ResourceType:=GetType(My.Resources.DisplayResources))>
    <NotMapped>
    Public ReadOnly Property Formulary() As Formularies
        Get
            ' The checks run in order and the first matching branch wins; anything unmatched, or
            ' an exception such as one from a Nothing Description, leaves Other.
            Dim f = Formularies.Other
            Dim i = {"capsule", "lozenge", "lyophilisate", "tablet", "immediate release"}
            Dim l = {"sustained release", "sustained-release", "sustained - release", "modified release", "modified-release", "modified - release", "prolonged release", "prolonged-release", "prolonged - release"}
            Dim li = {"pre - filled syringe", "sachet", "ml ", "mls "}
            Dim inj = {"ampoule", "vial", "injection"}

            Try
                ' Solid forms: "Morphine 10mg modified-release tablets" matches "tablet" and then
                ' "modified-release", giving Sustained_Release; without a release keyword it is
                ' Immediate_Release.
                If (i.Any(Function(x) Description.ToLower().Contains(x))) Then
                    If (l.Any(Function(x) Description.ToLower().Contains(x))) Then
                        f = Formularies.Sustained_Release
                    Else
                        f = Formularies.Immediate_Release
                    End If
                ElseIf (li.Any(Function(x) Description.ToLower().Contains(x)) Or DoseUnits.ToLower.EndsWith("ml") Or DoseUnits.ToLower.EndsWith("mls") Or DoseUnits.ToLower.EndsWith("sachets") Or DoseUnits.ToLower.EndsWith("sachet")) Then
                    If (inj.Any(Function(x) Description.ToLower().Contains(x))) Then
                        f = Formularies.Injection
                    Else
                        f = Formularies.Liquid
                    End If
                ElseIf (inj.Any(Function(x) Description.ToLower().Contains(x))) Then
                    f = Formularies.Injection
                ElseIf (DoseUnits.ToLower().Contains("patch")) Then
                    f = Formularies.Patch
                ElseIf (DoseUnits.ToLower().Contains("modified release")) Then
                    f = Formularies.Sustained_Release
                End If

            Catch ex As Exception

            End Try

            Return f

        End Get
    End Property

    Public Overridable Property GTINs() As List(Of GTIN)


    ''' <summary>
    ''' Each member is a distinct power of two, so several can be combined with Or; All is 2047, the
    ''' sum of 1 through 1024.
    ''' </summary>
    <Flags()> Public Enum ControlledDrugCategory
        <Display(Name:="No controlled drug status")>
        No_controlled_drug_status = 1
        <Display(Name:="Schedule 1 (CD Lic)")>
        Schedule_1_CD_Lic = 2
        <Display(Name:="Schedule 2 (CD)")>
        Schedule_2_CD = 4
        <Display(Name:="Schedule 2 (CD Exempt Safe Custody)")>
        Schedule_2_CD_Exempt_Safe_Custody = 8
        <Display(Name:="Schedule 3 (CD No Register)")>
        Schedule_3_CD_No_Register = 16
        <Display(Name:="Schedule 3 (CD No Register Exempt Safe Custody)")>
        Schedule_3_CD_No_Register_Exempt_Safe_Custody = 32
        <Display(Name:="Schedule 3 (CD No Register Phenobarbital)")>
        Schedule_3_CD_No_Register_Phenobarbital = 64
        <Display(Name:="Schedule 3 (CD No Register Temazepam)")>
        Schedule_3_CD_No_Register_Temazepam = 128
        <Display(Name:="Schedule 4 (CD Anab)")>
        Schedule_4_CD_Anab = 256
        <Display(Name:="Schedule 4 (CD Benz)")>
        Schedule_4_CD_Benz = 512
        <Display(Name:="Schedule 5 (CD Inv)")>
        Schedule_5_CD_Inv = 1024
        All = 2047
    End Enum

    ''' <summary>
    ''' Members take the implicit values 0 to 5, so Immediate_Release is the enum's default value.
    ''' </summary>
    Public Enum Formularies
        <Display(Name:="Immediate Release")>
        Immediate_Release
        <Display(Name:="Injection")>
        Injection
        <Display(Name:="Liquid")>
        Liquid
        <Display(Name:="Sustained Release")>
        Sustained_Release
        <Display(Name:="Other")>
        Other
        <Display(Name:="Patch")>
        Patch
    End Enum

End Class
