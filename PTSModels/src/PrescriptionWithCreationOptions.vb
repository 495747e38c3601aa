''' <summary>
''' Pairs a prescription with an optional start flag and a notes list that starts empty.
''' </summary>
Public Class PrescriptionWithCreationOptions
    Public Property prescription As Prescription
    Public Property start As Boolean?
    Public Property notes As New List(Of NoteViewModel)
End Class
