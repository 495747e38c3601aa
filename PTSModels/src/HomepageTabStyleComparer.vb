Imports System.Runtime.CompilerServices

''' <summary>
''' Matches a user's view to the homepage tab it shows.
''' </summary>
Public Class HomepageTabStyleComparer
    Public Overloads Function Equals(view As UserView, tab As HomepageTab) As Boolean
        Return view.HomepageTabID = tab.HomepageTabID
    End Function
End Class

Public Module HomepageTabStyleComparerExtensions
    <Extension>
    Public Function Contains(views As IEnumerable(Of UserView), d As HomepageTab, comparer As HomepageTabStyleComparer) As Boolean
        Return views.Any(Function(v) comparer.Equals(v, d))
    End Function
End Module
