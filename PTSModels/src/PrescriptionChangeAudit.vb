' Records one field-level change made to a prescription or to a record under it. EntityChanged and
' EntityID identify the changed record, FieldChanged names the field, and OldValue and NewValue
' hold text forms of the values. The constructor stamps the change time.
Imports System.ComponentModel.DataAnnotations

Public Class PrescriptionChangeAudit

    Public Sub New()

        DateOfChange = Date.Now

    End Sub

    ''' <summary>
    ''' Stored as the underlying integer, so reordering these members would change the meaning of
    ''' rows already saved.
    ''' </summary>
    Enum ChangeTypes

        Amendment
        Addition
        Deletion
        Other

    End Enum

    ''' <summary>
    ''' Named as ClassName plus ID, so by convention it is the primary key.
    ''' </summary>
    Public Property PrescriptionChangeAuditID As Integer

    <Required>
    Public Property PrescriptionID As Integer

    <Required>
    <MaxLength(128)>
    Public Property UserID As String

    <Required>
    Public Property DateOfChange As Date

    <Required>
    Public Property TypeOfChange As ChangeTypes

    <Required>
    <MaxLength(50)>
    Public Property EntityChanged As String

    <Required>
    Public Property EntityID As Integer

    <Required>
    <MaxLength(50)>
    Public Property FieldChanged As String

    ''' <summary>
    ''' Optional, unlike the identifying fields. Text longer than 1000 characters fails validation
    ''' rather than being cut short.
    ''' </summary>
    <MaxLength(1000)>
    Public Property OldValue As String

    <MaxLength(1000)>
    Public Property NewValue As String

    Public Overridable Property Prescription As Prescription

    Public Overridable Property User As PTSUser

End Class
