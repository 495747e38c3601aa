''' <summary>
''' Event record: resource, ID, event name, timestamp as text, and links.
''' </summary>
Public Class RenrarioEvent
    Public Property resource As String
    Public Property id As String
    Public Property [event] As String
    Public Property timestamp As String
    Public Property _links As Object
End Class
