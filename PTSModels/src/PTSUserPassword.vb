' Stores one hashed password for a user, keyed by that user's string ID, along with the time it
' was set.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

Public Class PTSUserPassword
    Public Sub New()
        ' Stamps the local server time at creation; a row loaded from the database replaces it
        ' with the stored date.
        Me.PasswordDate = DateTime.Now
    End Sub

    <Schema.DatabaseGenerated(Schema.DatabaseGeneratedOption.Identity)>
    Property PTSUserPasswordID As Integer
    <Required, MaxLength(128)>
    Public Property PTSUserID As String
    <Required>
    Public Property HashedPassword As String
    <Required>
    Public Property PasswordDate As Date

    Overridable Property PTSUser As PTSUser

End Class
