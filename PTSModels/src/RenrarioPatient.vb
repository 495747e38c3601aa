''' <summary>
''' Patient record: ID, reference, name, date of birth and mobile number.
''' </summary>
Public Class RenrarioPatient
    Public Property id As String
    Public Property reference As String
    Public Property name As String
    Public Property dateOfBirth As Date
    Public Property mobileNumber As String
End Class
