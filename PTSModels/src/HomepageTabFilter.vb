' One stored filter on a homepage tab, plus the validator for its Values text. A filter names a
' table and a field of up to 50 characters each, holds a comma-separated value list, a group
' number and an Exclude flag, and links back to its tab. JsonIgnore on that link stops
' serialization of a tab with its filters from looping back into the tab.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json
Public Class HomepageTabFilter

    Sub New()

        'defaults
        Exclude = False
    End Sub
    Public Property HomepageTabFilterID As Integer
    Public Property HomepageTabID As Integer

    <MaxLength(50)>
    Public Property TableToFilter As String
    <MaxLength(50)>
    Public Property FieldToFilter As String
    <FilterValueIsValid>
    Public Property Values As String '(comma delimited list of values - case insensitive)
    Public Property FilterGroup As Integer '(groups of filters (values) that should work together (inclusive or?)
    Public Property Exclude As Boolean

    'read-only link back
    <JsonIgnore>
    Public Overridable Property HomepageTab As HomepageTab

End Class

<AttributeUsage(AttributeTargets.Property)>
Public Class FilterValueIsValidAttribute
    Inherits ValidationAttribute

    ''' <summary>
    ''' Rejects a blank value, a lone comma, empty items such as the middle of "A,,B", and any item
    ''' like "x:}" whose text after the first colon begins with "}". The item checks run only when
    ''' the text contains a comma, so a single "x:}" passes, and an exception in the outer checks
    ''' returns Success.
    ''' </summary>
    Protected Overrides Function IsValid(ByVal value As Object, ByVal validationContext As ValidationContext) As ValidationResult
        Try
            If IsNothing(value) OrElse value = "" Then
                Return New ValidationResult("Cannot be blank")
            End If
            If value.contains(",") Then
                If Len(value) = 1 Then
                    Return New ValidationResult("Cannot be blank")
                End If
                Try
                    Dim valarray As String() = value.split(",")
                    For Each val As String In valarray
                        If IsNothing(val) OrElse val = "" Then
                            Return New ValidationResult("Cannot be blank")
                        End If
                        If val.Contains(":") Then 'date section
                            If Left(val.Split(":")(1), 1) = "}" Then ' only start
                                Return New ValidationResult("Cannot be blank")
                            End If
                        End If
                    Next
                    Return ValidationResult.Success
                Catch ex As Exception
                    Return New ValidationResult("Cannot be blank")
                End Try
            Else
                Return ValidationResult.Success
            End If

        Catch ex As Exception
            Return ValidationResult.Success
        End Try

    End Function


End Class
