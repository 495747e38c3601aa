''' <summary>
''' Carries a prescription id, the new status, its date and the user barcode, plus a
''' SendTriggerNotes list that starts empty.
''' </summary>
Public Class PrescriptionWithStatusChangeInfo
    Public Property PrescriptionId As Integer
    Public Property Status As Prescription.PrescriptionStatus
    Public Property StatusDate As DateTime
    Public Property UserBarcode As String
    Public Property SendTriggerNotes As New List(Of PTSAPINote)
End Class
