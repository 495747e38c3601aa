Imports System.ComponentModel.DataAnnotations

''' <summary>
''' Makes a property required only while another property of the same object holds the given value.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public Class RequiredIfAttribute
    Inherits ValidationAttribute

    Public ReadOnly Property OtherProperty As String
    Public ReadOnly Property OtherValue As Object

    Public Sub New(otherProperty As String, otherValue As Object)
        Me.OtherProperty = otherProperty
        Me.OtherValue = otherValue
    End Sub

    Protected Overrides Function IsValid(value As Object, validationContext As ValidationContext) As ValidationResult
        ' Finds the other property by name on the object's runtime type through reflection; a name
        ' that matches no public property gives Nothing, so the check then passes.
        Dim other = validationContext.ObjectType.GetProperty(OtherProperty)?.GetValue(validationContext.ObjectInstance)
        ' Equals includes the boxed type, so an Integer property never matches a Long OtherValue;
        ' an empty string counts as missing, just like Nothing.
        If other IsNot Nothing AndAlso other.Equals(OtherValue) AndAlso (value Is Nothing OrElse value.ToString = "") Then
            Return New ValidationResult(ErrorMessage, {validationContext.MemberName})
        End If
        Return ValidationResult.Success
    End Function
End Class
