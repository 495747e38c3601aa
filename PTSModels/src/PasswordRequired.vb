' Validates a BookingInViewModel field that must be non-empty only when requiresPassword is True.
' Otherwise any value passes.
Imports System.ComponentModel.DataAnnotations

Public Class PasswordRequired
    Inherits ValidationAttribute

    Protected Overrides Function IsValid(value As Object, validationContext As ValidationContext) As ValidationResult
        If CType(validationContext.ObjectInstance, BookingInViewModel).requiresPassword = True Then
            ' In VB, Nothing compared with "" is equal, so a null value also fails here.
            If value = "" Then
                Dim propertyNames() As String = {validationContext.MemberName}
                Return New ValidationResult(propertyNames(0) & " is Required", propertyNames)
            Else
                Return ValidationResult.Success
            End If
        Else
            Return ValidationResult.Success

        End If


    End Function

End Class
