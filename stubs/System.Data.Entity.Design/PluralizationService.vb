' Stand-in for System.Data.Entity.Design: English pluralization, handed on to the Humanizer.Core package.
Imports System.Globalization
Imports Humanizer

Namespace System.Data.Entity.Design.PluralizationServices

    Public Class PluralizationService

        Friend Sub New()
        End Sub

        ''' <summary>Only English cultures are supported, as with the real service.</summary>
        Public Shared Function CreateService(culture As CultureInfo) As PluralizationService
            If culture.TwoLetterISOLanguageName <> "en" Then Throw New NotImplementedException("Pluralization is only supported for English.")
            Return New PluralizationService
        End Function

        Public Function Pluralize(word As String) As String
            Return word.Pluralize(inputIsKnownToBeSingular:=False)
        End Function

        Public Function IsSingular(word As String) As Boolean
            Return String.Equals(word.Singularize(inputIsKnownToBePlural:=False), word, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

End Namespace
