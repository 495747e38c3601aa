' Validates a property as a ten-digit number whose last digit matches a modulus 11 check digit
' computed from the first nine. Spaces are removed before every check, and any exception thrown is
' reported as a length error.
Imports System.ComponentModel.DataAnnotations

<AttributeUsage(AttributeTargets.Property)>
Public Class NHSNoIsValid
    Inherits ValidationAttribute

    Protected Overrides Function IsValid(value As Object, validationContext As ValidationContext) As ValidationResult
        Try
            Dim member As String() = New String(0) {validationContext.MemberName}

            ' An empty value is accepted here, so this attribute alone does not make the field
            ' required.
            If value = "" Then Return ValidationResult.Success
            If Len(Replace(value, " ", "")) <> 10 Then Return New ValidationResult(member(0) + " must be a 10 digit number")
            If Not IsNumeric(Replace(value, " ", "")) Then Return New ValidationResult(member(0) + " must be a 10 digit number")
            ' CalcCheckDigit returns -1 for numbers it rejects, and no digit can equal -1, so
            ' those fail with the check-digit message.
            If CInt(Right(Replace(value, " ", ""), 1)) <> CalcCheckDigit(value) Then Return New ValidationResult(member(0) + " has an incorrect check-digit")
            Return ValidationResult.Success
        Catch ex As Exception
            Return New ValidationResult(validationContext.MemberName + " must be a 10 digit number")
        End Try
    End Function
    Private Function CalcCheckDigit(ByVal NHSNo As String) As Integer
        Dim i As Integer
        Dim iNo As Integer
        Dim iSum As Integer = 0
        Dim iCheckDigit As Integer = 0
        Dim iRemainder As Integer

        'Get the first digit
        Dim iprevious As Integer = -1
        Dim bwholethingisthesamenumber As Boolean = False
        For i = 1 To 9
            iNo = CInt(Mid(Replace(NHSNo, " ", ""), i, 1))
            If iprevious > -1 Then
                If iNo = iprevious Then
                    bwholethingisthesamenumber = False
                Else
                    bwholethingisthesamenumber = True
                    Exit For
                End If
            Else
                iprevious = iNo
            End If
        Next i
        If bwholethingisthesamenumber = False Then
            Return -1
        End If

        For i = 1 To 9
            iNo = CInt(Mid(Replace(NHSNo, " ", ""), i, 1))
            ' Weights run from 10 down to 2. For 401 023 2137 the sum is 92, the remainder is 4,
            ' and 11 - 4 = 7, which matches the last digit.
            iSum = iSum + (iNo * (11 - i))
        Next i
        Math.DivRem(iSum, 11, iRemainder)
        iCheckDigit = 11 - iRemainder
        If iCheckDigit = 11 Then
            iCheckDigit = 0
        End If
        ' A result of 10 cannot be a single digit, so -1 marks the number invalid.
        If iCheckDigit = 10 Then
            iCheckDigit = -1
        End If
        Return iCheckDigit
    End Function
End Class
