' Checks that a property set to the Report tab style has a non-empty ReportList property on the
' same object.
Imports System.ComponentModel.DataAnnotations
<AttributeUsage(AttributeTargets.Property)>
Public Class HasReportsAttribute
    Inherits ValidationAttribute
    Protected Overrides Function IsValid(
        ByVal value As Object,
        ByVal validationContext As ValidationContext) _
      As ValidationResult
        Try
            ' If ReportList is absent or reading it fails, the Catch reports success.
            If value = HomepageTab.TabStyles.Report AndAlso validationContext.ObjectType.GetProperty("ReportList").GetValue(validationContext.ObjectInstance) = "" Then
                Return New ValidationResult("Must specify Reports")
            End If
            Return ValidationResult.Success
        Catch ex As Exception
            Return ValidationResult.Success
        End Try
    End Function
End Class
