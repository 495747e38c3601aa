''' <summary>
''' A flattened drug record with a string id, description, controlled drug category, and dose units
''' and strength as text.
''' </summary>
Public Class SimpleDrugAPI
    Public Property SimpleDrugAPIID As String
    Public Property Description As String
    Public Property ControlledDrug As Drug.ControlledDrugCategory
    Public Property DoseUnits As String
    Public Property Strength As String
End Class
