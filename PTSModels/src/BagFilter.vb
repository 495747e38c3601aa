''' <summary>
''' Pairs a bag ID with its description; it holds no logic.
''' </summary>
Public Class BagFilter
    Public Property BagID As Long
    Public Property BagDescription As String
End Class
