' An entity recording one action against a ward stock item. It links the action to the user who
' instigated it and to an optional witness. It can also link a prescription, a ward and an
' amendment reason through navigation properties. Dose changes are split across three nullable
' fields for stock, patient-own and TTO quantities, and each row also stores a running total.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

''' <summary>
''' This is model used to store what actions have been performed against a ward stock item
''' </summary>
Public Class WardStockTransaction
    ''' <summary>
    ''' The database generates this key on insert, so a new transaction does not need it set
    ''' beforehand.
    ''' </summary>
    <DatabaseGeneratedAttribute(DatabaseGeneratedOption.Identity)>
    Public Property WardStockTransactionID As Long
    <Required>
    Public Property WardStockItemID As Integer
    <Required>
    Public Property TransactionDate As Date
    'Some actions record stock changes in different fields
    Public Property NoOfStockDoses As Decimal?
    Public Property NoOfPatientDoses As Decimal?
    Public Property NoOfTTODoses As Decimal?
    <MaxLength(100)>
    Public Property RequisitionNumber As String
    <MaxLength(100)>
    Public Property PatientID As String
    <MaxLength(250)>
    Public Property Supplier As String
    ''' <summary>
    ''' Nullable, so a transaction may have no ward and the Ward navigation below may be empty.
    ''' </summary>
    Public Property WardID As Integer?
    <MaxLength(1000)>
    Public Property PatientName As String
    Public Property PrescriptionID As Integer?
    <Required>
    Public Property TransactionType As TypeOfTransaction
    <Required>
    <MaxLength(128)>
    Public Property InstigatorID As String
    <MaxLength(128)>
    Public Property WitnessID As String
    Public Property ReasonNotes As String
    Public Property CDReasonForAmendmentID As Integer?
    Public Property RunningTotal As Decimal = 0
    Public Overridable Property WardStockItem As WardStockItem
    ''' <summary>
    ''' The ForeignKey attributes tie the Instigator and Witness navigations to their own ID
    ''' columns, so the two PTSUser links do not share a key.
    ''' </summary>
    <ForeignKey("InstigatorID")>
    Public Overridable Property Instigator As PTSUser
    <ForeignKey("WitnessID")>
    Public Overridable Property Witness As PTSUser
    Public Overridable Property Prescription As Prescription
    Public Overridable Property Ward As Ward
    Public Overridable Property CDReasonForAmendment As CDReasonForAmendment

    ''' <summary>
    ''' The members are unnumbered, so each takes its position from 0 upward: ReceiveWardStock is 0
    ''' and Balance is 4. Inserting or reordering members changes what existing stored values mean.
    ''' </summary>
    Public Enum TypeOfTransaction
        ''' <summary>
        ''' Each Display name gives the readable label for its kind.
        ''' </summary>
        <Display(Name:="Receive Stock")> ReceiveWardStock
        <Display(Name:="Receive Patient Own")> ReceivePatientStock
        <Display(Name:="Amendment of Stock")> AmendWardStock
        <Display(Name:="Amendment of Patient Own")> AmendPatientStock
        <Display(Name:="Balance Check")> Balance
        <Display(Name:="Removal of Stock")> RemoveWardStock
        <Display(Name:="Removal of Patient Own")> RemovePatientStock
        <Display(Name:="Administration from Stock")> AdministerWardStock
        <Display(Name:="Administration from Patient Own")> AdministerPatientStock
        <Display(Name:="Destruction of Stock")> DestroyWardStock
        <Display(Name:="Destruction of Patient Own")> DestroyPatientStock
        <Display(Name:="Receive Supplier Stock")> ReceiveSupplierStock
        <Display(Name:="Receive From Ward")> ReceiveFromWard
        <Display(Name:="Key Handover")> KeyHandover
        ''' <summary>
        ''' The STL/TTO kinds occupy values 14 to 18, apart from the stock and patient-own kinds.
        ''' </summary>
        <Display(Name:="Receive STL/TTO Medication")> ReceiveTTOStock
        <Display(Name:="Amend STL/TTO Medication")> AmendTTOStock
        <Display(Name:="Remove STL/TTO Medication")> RemoveTTOStock
        <Display(Name:="Administer from STL/TTO Medication")> AdministerTTOStock
        <Display(Name:="Destroy STL/TTO Medication")> DestroyTTOStock
        ''' <summary>
        ''' Highest value, 19.
        ''' </summary>
        <Display(Name:="Receive Patient Stock From Ward")> ReceivePatientStockFromWard
    End Enum

End Class
