''' <summary>
''' Holds one activity with its recorder and start time, while Ended is nullable so an activity may
''' lack an end time.
''' </summary>
Public Class EventViewModel
    Public Property Activity As String
    Public Property RecordedBy As String
    Public Property Started As DateTime
    Public Property Ended As DateTime?
End Class
