''' <summary>
''' Holds one entry of a timeline: its kind from a fixed set of event types, a start time and a
''' nullable end time, a related object id and user id, header and detail text, an icon with its
''' colour, and a patient-contacted flag.
''' </summary>
Public Class TimelineEvent
    Public Property TimelineEventID As Guid = System.Guid.Empty
    Public Enum TimelineEventTypes
        Activity
        WaitingForActivity
        Note
        NoteError
        NoteSuspend
        NoteCancel
        Receipt
        Start
        Completion
        Collection
        Delivery
        Bag
        System
    End Enum
    Public Property TimelineEventType As TimelineEventTypes
    Public Property Started As Date
    Public Property Ended As Date?
    Public Property RelatedObjectId As Integer
    Public Property HeaderText As String
    Public Property DetailText As String
    Public Property Icon As String
    Public Property IconColour As String
    Public Property RelatedUserId As String
    Public Property PatientContacted As Boolean
End Class
