' Describes one label to print: its kind, the string ID of the data it shows, optional extra data
' and the printer to use.
Imports System.ComponentModel.DataAnnotations.Schema

Public Class Label
    Public Sub New()
        ' Set in the constructor, so every label has an ID before any property is set; assigning
        ' LabelID later replaces it.
        Me.LabelID = Guid.NewGuid.ToString
    End Sub
    Public Property LabelID As String
    Public Property LabelType As LabelTypes
    Public Property DataId As String
    Public Property AdditionalDataId As Integer
    Public Property UseQRCode As Boolean
    Public Property PrinterID As Integer
    Public Overridable Property Printer As Printer
    Public Overridable Property AdditionalData As Object

    ''' <summary>
    ''' Members take values from 0 upward in declaration order, so inserting or reordering them
    ''' changes their numbers.
    ''' </summary>
    Enum LabelTypes
        PrescriptionLabel
        PrescriptionTicket
        Activity
        Bag
        ResponsiblePharmacist
        Drug
        PTSUser
        Note
        Patient
        WardCollection
        WardDelivery
        WardGroupCollection
        Collection
        Delivery
        NoOfItemsDispensed
        NoOfItemsToFollow
        CreatePrescription
        SummaryLabel
        NoteList
        PrescriptionType
        ChangeDispensary
        CreateToFollow
        Text
        YesNo
        ChangeWard
        DeliveryUserQR
        CDOrder
        Address
        CloseDispensary
        OpenBookingInScreen
        ViewPrescriptionDetails
        StoresLabel
        A4Requisition
    End Enum

End Class
