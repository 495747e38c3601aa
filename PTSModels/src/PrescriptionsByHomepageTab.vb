''' <summary>
''' Holds a tab's id and description, its prescription list and status filter list (both start
''' empty, so callers can add without a null check), and two separate Note references.
''' </summary>
Public Class PrescriptionsByHomepageTab
    Public Property PrescriptionsByHomepageTabId As Integer
    Public Property HomepageTabDescription As String
    Public Property HomepageTabPrescriptions As New List(Of SimplePrescriptionAPI)
    Public Property HomepageTabStatusFilters As New List(Of Prescription.PrescriptionStatus)
    Public Property CollectionErrorNote As Note
    Public Property DeliveryErrorNote As Note
End Class
