' Entity for the Regimens table: a described regimen that owns its list of regimen items.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
<Table("Regimens")>
Public Class Regimen
    Public Sub New()
        ' Starts with an empty list so items can be added before the regimen is saved.
        Me.RegimenItems = New List(Of RegimenItem)
    End Sub

    <Required, Schema.DatabaseGenerated(DatabaseGeneratedOption.Identity)>
    Public Property RegimenID As Integer

    <MaxLength(100, ErrorMessage:="The field Description can be a maximum of 100 characters long.")>
    Public Property Description As String

    Overridable Property RegimenItems As List(Of RegimenItem)
End Class
