' One sort or grouping rule for a homepage tab, tied to it by HomepageTabID and linked back
' through a JSON-ignored navigation property. IsGrouping defaults to False, so a new rule sorts
' without grouping, and the four-character limit on SortDirection fits its longest value.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports Newtonsoft.Json
Public Class HomepageTabSort

    Sub New()

        'defaults
        IsGrouping = False
    End Sub
    Public Property HomepageTabSortID As Integer
    Public Property HomepageTabID As Integer

    <MaxLength(50)>
    Public Property TableToSort As String
    <MaxLength(50)>
    Public Property FieldToSort As String
    Public Property SortIndex As Integer '(sort & group order)
    <MaxLength(4)>
    <Display(Name:="SortDirection", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property SortDirection As String ' DESC or ASC
    <Display(Name:="IsGrouping", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property IsGrouping As Boolean
    'read-only link back
   <JsonIgnore> Public Overridable Property HomepageTab As HomepageTab
End Class
