''' <summary>
''' Links a user to a dispensary, flagging the user's default and homepage display; new links start
''' active.
''' </summary>
Public Class UserDispensary

    Public Property UserDispensaryID As Integer
    Public Property PTSUserId As String
    Public Property DispensaryID As Integer
    Public Property isDefault As Boolean
    Public Property displayOnHomepage As Boolean
    Public Property Active As Boolean = True

    Public Overridable Property PTSUser As PTSUser
    Public Overridable Property Dispensary As Dispensary
End Class
