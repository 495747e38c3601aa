' Persisted settings for one configurable homepage tab: the constructor sets defaults, two enums
' choose the tab style and progress bar and are written to JSON as member names, and lists of
' filters and sorts belong to the tab by HomepageTabID. The NotMapped read-only properties are
' computed, not stored. Each read of FilterDescription, TextFilterDescription, NoOfRoles or
' NoOfUsers opens its own ApplicationDbContext and queries by HomepageTabID, so these give
' meaningful results only after the tab has its saved ID, and every access runs the query again.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports System.ComponentModel.DataAnnotations.Schema

Public Class HomepageTab

    Sub New()
        'defaults
        Description = ""
        RefreshSeconds = 60
        DisplayPrescriptionStatsOnGroupHeader = True
        DisplayItemStatsOnGroupHeader = True
        DisplayAverageWaitOnColStatusGroupHeader = True
        ' The default is RAGProgress (1), not the zero member RAGSolid, so a new tab differs from
        ' an unset enum value.
        ShowProgressBar = ProgressBarTypes.RAGProgress
        ShowRelatedBatches = False
        ShowPrescriptionIds = True
    End Sub

    ''' <summary>
    ''' The computed properties below read this key, and HomepageTabFilter.HomepageTabID and
    ''' HomepageTabSort.HomepageTabID match it.
    ''' </summary>
    Public Property HomepageTabID As Integer
    <MaxLength(500, ErrorMessage:="The field Description can be a maximum of 500 characters long.")> ' restricted to database size
    <AllowHtml>
    Public Property Description As String

    <NotMapped>
    Public ReadOnly Property PrettyDescription As String
        Get
            ' Swaps the placeholder token for readable text for display only, while Description
            ' keeps the token; the constructor's empty default gives Replace a string to work on
            ' for new tabs.
            Return Description.Replace("[DEFAULTWARDORDISP]", "'description of users default ward or dispensary'")
        End Get
    End Property

    <HasReports> ' use a custom validator to remind user to create a report server address and sometimes temp reports folder
    <JsonConverter(GetType(StringEnumConverter))>
    <Display(Name:="TabStyle", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property TabStyle As TabStyles
    Public Property ReportList As String 'list of reports/widgets/listdata that the user has selected ... if any

    <Display(Name:="RefreshSeconds", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property RefreshSeconds As Integer

    <Display(Name:="DisplayPrescriptionStatsOnGroupHeader", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property DisplayPrescriptionStatsOnGroupHeader As Boolean

    <Display(Name:="DisplayItemStatsOnGroupHeader", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property DisplayItemStatsOnGroupHeader As Boolean

    <Display(Name:="DisplayAverageWaitOnColStatusGroupHeader", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property DisplayAverageWaitOnColStatusGroupHeader As Boolean

    <JsonConverter(GetType(StringEnumConverter))>
    <Display(Name:="ShowProgressBar", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property ShowProgressBar As ProgressBarTypes

    <Display(Name:="ShowRelatedBatches", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property ShowRelatedBatches As Boolean

    <Display(Name:="ShowPrescriptionIds", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property ShowPrescriptionIds As Boolean

    ''' <summary>
    ''' Numbers are explicit and not in declaration order, so RAGSolid is 0; the Display names are
    ''' literal text rather than resource lookups as in TabStyles.
    ''' </summary>
    Public Enum ProgressBarTypes
        <Display(Name:="RAG progress bar")> RAGProgress = 1
        <Display(Name:="RAG solid background")> RAGSolid = 0
        <Display(Name:="Activity progress bar")> ActivityProgress = 2
        <Display(Name:="Activity solid background")> ActivitySolid = 3
    End Enum

    ''' <summary>
    ''' Values are explicit and 1 is unused; JSON carries member names through StringEnumConverter
    ''' on TabStyle, so renaming a member changes serialized output while renumbering changes the
    ''' integer value.
    ''' </summary>
    Public Enum TabStyles
        <Display(Name:="TabStylesStandard", ResourceType:=GetType(My.Resources.DisplayResources))> Standard = 0
        <Display(Name:="TabStylesOnScreenScanner", ResourceType:=GetType(My.Resources.DisplayResources))> OnScreenScanner = 2
        <Display(Name:="TabStylesDispensaryDisplay", ResourceType:=GetType(My.Resources.DisplayResources))> DispensaryDisplay = 3
        <Display(Name:="TabStylesExternalDisplay", ResourceType:=GetType(My.Resources.DisplayResources))> ExternalDisplay = 4
        <Display(Name:="TabStylesDeliveryDisplay", ResourceType:=GetType(My.Resources.DisplayResources))> DeliveryDisplay = 5
        <Display(Name:="TabStylesReport", ResourceType:=GetType(My.Resources.DisplayResources))> Report = 6
        <Display(Name:="TabStylesTempReport", ResourceType:=GetType(My.Resources.DisplayResources))> TempReport = 7
        <Display(Name:="TabStylesMobileApp", ResourceType:=GetType(My.Resources.DisplayResources))> MobileApp = 8
        <Display(Name:="TabStylesActivityReport", ResourceType:=GetType(My.Resources.DisplayResources))> TempActivityReport = 9 'temp location for develpment
        <Display(Name:="TabStylesCDReport", ResourceType:=GetType(My.Resources.DisplayResources))> TempCDReport = 10 'temp location for develpment
    End Enum

    <NotMapped>
    Public ReadOnly Property FilterDescription As String
        Get
            Using ctx = New ApplicationDbContext()
                ' Passing False here and True in TextFilterDescription is the only difference
                ' between the two descriptions; the context is disposed after each read.
                Return ctx.GetHomepageTabFilterDescription(HomepageTabID, False)
            End Using
        End Get
    End Property
    <NotMapped>
    Public ReadOnly Property TextFilterDescription As String
        Get
            Using ctx = New ApplicationDbContext()
                Return ctx.GetHomepageTabFilterDescription(HomepageTabID, True)
            End Using
        End Get
    End Property

    <NotMapped>
    Public ReadOnly Property NoOfRoles() As Integer
        Get
            Using ctx As New ApplicationDbContext
                Try
                    ' Joins each user to their UserViews and counts template users that have a
                    ' view on this tab; users are selected without Distinct, so a user with two
                    ' views on this tab counts twice.
                    Return (From u In ctx.Users, v In u.UserViews Where v.HomepageTabID = HomepageTabID And u.IsTemplate = True Select u).Count
                Catch ex As Exception
                    ' Any failure, such as a database error, reads as 0.
                    Return 0
                End Try
            End Using
        End Get
    End Property

    <NotMapped>
    Public ReadOnly Property NoOfUsers() As Integer
        Get
            Using ctx As New ApplicationDbContext
                Try
                    ' Same query as NoOfRoles but counting non-template users, with the same
                    ' duplicate counting and zero-on-failure behaviour.
                    Return (From u In ctx.Users, v In u.UserViews Where v.HomepageTabID = HomepageTabID And u.IsTemplate = False Select u).Count
                Catch ex As Exception
                    Return 0
                End Try
            End Using
        End Get
    End Property

    'extra fields
    <NotMapped>
    Public Property Count As Integer


    ''' <summary>
    ''' Overridable lets Entity Framework build lazy-loading proxies for the child filters and
    ''' sorts.
    ''' </summary>
    Public Overridable Property HomepageTabFilters As List(Of HomepageTabFilter)
    Public Overridable Property HomepageTabSorts As List(Of HomepageTabSort)
End Class
