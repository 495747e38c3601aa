''' <summary>
''' Integer-coded report kinds; None is 0, the enum's default value.
''' </summary>
Public Enum ReportType As Integer
    None = 0
    Prescription = 1
    Activity = 2
    CDRegister = 3
End Enum
