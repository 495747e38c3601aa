''' <summary>
''' Links a user to a ward by id, flagging whether it is the user's default.
''' </summary>
Public Class UserWard

    Public Property UserWardID As Integer
    Public Property PTSUserId As String
    Public Property WardID As Integer
    Public Property IsDefault As Boolean

    Public Overridable Property PTSUser As PTSUser
    Public Overridable Property Ward As Ward
End Class
