' Validates a property of a PatientViewModel as conditionally required. A null value fails with
' "<member> is Required" when any of NationalID, LocalID, Forename or FamilyName has text. If all
' four are blank, or the value is not null, it passes.
Imports System.ComponentModel.DataAnnotations

<AttributeUsage(AttributeTargets.Property)>
Public Class NoOfItemsIsValidAttribute
    Inherits ValidationAttribute

    Protected Overrides Function IsValid(value As Object, validationContext As ValidationContext) As ValidationResult

        ' Each identifier becomes "" when Nothing, so a missing field and an empty one compare the
        ' same below.
        Dim NI As Object = IIf(CType(validationContext.ObjectInstance, PatientViewModel).NationalID Is Nothing, "", CType(validationContext.ObjectInstance, PatientViewModel).NationalID)
        Dim LD As Object = IIf(CType(validationContext.ObjectInstance, PatientViewModel).LocalID Is Nothing, "", CType(validationContext.ObjectInstance, PatientViewModel).LocalID)
        Dim FR As Object = IIf(CType(validationContext.ObjectInstance, PatientViewModel).Forename Is Nothing, "", CType(validationContext.ObjectInstance, PatientViewModel).Forename)
        Dim FAMILY As Object = IIf(CType(validationContext.ObjectInstance, PatientViewModel).FamilyName Is Nothing, "", CType(validationContext.ObjectInstance, PatientViewModel).FamilyName)
        Dim propertyNames() As String = {validationContext.MemberName}

        Try
            If value Is Nothing Then
                ' Example: NationalID "123" with a null value gives the error, while four empty
                ' fields give Success.
                If (NI = "" And LD = "" And FR = "" And FAMILY = "") Then
                    Return ValidationResult.Success
                Else
                    Return New ValidationResult(propertyNames(0) & " is Required", propertyNames)
                End If


            Else
                Return ValidationResult.Success
            End If


        Catch ex As Exception
            ' An error raised inside the check is treated as passing.
            Return ValidationResult.Success
        End Try

    End Function
End Class
