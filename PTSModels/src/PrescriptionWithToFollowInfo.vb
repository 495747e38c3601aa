''' <summary>
''' Groups a prescription id, user barcode and type id with two integer lists that start empty, and
''' a usingDrugIds flag that defaults to False.
''' </summary>
Public Class PrescriptionWithToFollowInfo
    Public Property PrescriptionId As Integer
    Public Property UserBarcode As String
    Public Property PrescriptionTypeId As Integer
    Public Property NoOfItems As New List(Of Integer)
    Public Property patientOrDrugIds As New List(Of Integer)
    Public Property usingDrugIds As Boolean = False
End Class
