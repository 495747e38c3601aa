' Holds the form data for booking in a prescription: the chosen type, ward, dispensary, printer
' and user, the timing fields, and the patients, notes and regimen items attached to it. Display
' attributes take their captions from the DisplayResources resource class, so each Name must match
' a key there. Initialisers set a new Guid, the booking mode, the barcode type and an empty
' password, so a new instance needs no further setup before use.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json

Partial Public Class BookingInViewModel
    ''' <summary>
    ''' StartType defaults to BookinAndStart, so callers wanting a plain booking must set it
    ''' explicitly.
    ''' </summary>
    Public Enum StartTypes
        <Display(Name:="Bookin", ResourceType:=GetType(My.Resources.DisplayResources))>
        Bookin
        <Display(Name:="BookinAndStart", ResourceType:=GetType(My.Resources.DisplayResources))>
        BookinAndStart
    End Enum


    ''' <summary>
    ''' Each new instance gets a fresh Guid, so the key only stays the same across requests if it is
    ''' bound or deserialized back onto the object.
    ''' </summary>
    <Key>
    Public Property BookingInViewModelID As Guid = Guid.NewGuid
    ''' <summary>
    ''' Read from the localised Prescription resource when the object is constructed.
    ''' </summary>
    Public Property PrescriptionDescription As String = My.Resources.DisplayResources.Prescription
    <Display(Name:="Type", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property PrescriptionTypeId As Integer
    <Display(Name:="Ward", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property WardId As Integer
    <Display(Name:="Dispensary", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property DispensaryId As Integer
    <Display(Name:="Printer", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property PrinterId As Integer
    <Display(Name:="BookedinBy", ResourceType:=GetType(My.Resources.DisplayResources))>
    <Required>
    Public Property UserId As String
    <Display(Name:="RequiredByDateTime", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property RequiredByDateTime As DateTime
    <Display(Name:="RequestedDateTime", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property RequestedDateTime As DateTime
    <Display(Name:="DeliveredByDateTime", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property DeliveredByDateTime As DateTime
    Public Property StartedDateTime As DateTime
    Public Property ShowRequestedDateTime As Boolean = False
    Public Property StartType As StartTypes = StartTypes.BookinAndStart
    Public Property isRegimin As Boolean = False
    <Display(Name:="Regimen", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property selectedRegimenID As Integer = 0
    Public Enum BarcodeTypes
        Normal
        QR
        None
    End Enum
    ''' <summary>
    ''' Normal is the default, and None is a separate explicit choice.
    ''' </summary>
    Public Property DefaultBarcodeType As BarcodeTypes = BarcodeTypes.Normal
    Public Property requiresPassword As Boolean = False
    <PasswordRequired>
    Property Password As String = ""
    <Display(Name:="RepeatDate", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property RepeatDate As DateTime?
    Public Property RepeatedPrescriptionId As Integer

    <Display(Name:="Patients", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Overridable Property Patients As List(Of PatientViewModel)
    <Display(Name:="Notes", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Overridable Property Notes As List(Of NoteViewModel)
    <Display(Name:="RegiminItems", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Overridable Property Batches As List(Of RegimenItemViewModel)
    Public Overridable Property PrescriptionType As PrescriptionType
End Class

''' <summary>
''' Pairs a drug with a dose and request and target times, and gets its own Guid on construction in
''' the same way as the booking view model.
''' </summary>
Public Class RegimenItemViewModel
    Public Property RegimenItemViewModelID As Guid = Guid.NewGuid
    Public Property PrescriptionTypeID As Integer
    Public Property Requested As DateTime
    Public Property TargetCompletionTime As DateTime
    Public Property DrugID As String
    Public Property Doses As Decimal
    Public Property ShowDoses As Boolean
    Public Overridable Property Drug As Drug
End Class
