''' <summary>
''' The JSON answer of an action: whether it worked, and the error when it did not.
''' </summary>
Public Class AM(Of T1, T2)
    Public Property success As T1
    Public Property [error] As T2

    Public Sub New(success As T1, [error] As T2)
        Me.success = success
        Me.error = [error]
    End Sub
End Class
