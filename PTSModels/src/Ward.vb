' Defines the entity classes for wards, their links to dispensaries, drugs and groups, group
' collection times and stock items, with data annotations driving validation and display labels
' from the DisplayResources class. Overridable navigation lists let the data context fill related
' rows, and the NotMapped read-only properties build display text from whatever has been loaded.
' The Ward and WardGroup summaries join sorted values with commas and cut them at 100 characters.
' WardStockItem.LastCheckDate opens its own ApplicationDbContext to find the newest balance
' transaction for the item.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

Public Class Ward

    Public Property WardID As Integer

    <Required>
    <MaxLength(100, ErrorMessage:="The field Description can be a maximum of 100 characters long.")>
    <Display(Name:="Description", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Description As String
    <Display(Name:="IsOpen", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property IsOpen As Boolean

    <Display(Name:="EPrescribingID", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property EPrescribingID As String = ""


    <Display(Name:="IsDischargeLounge", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property IsDischargeLounge As Boolean

    <Display(Name:="UsingCDKeyHandovers", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property UsingCDKeyHandovers As Boolean = False

    <Display(Name:="BalanceCheckInterval", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property BalanceCheckInterval As Integer = 1

    ''' <summary>
    ''' Joins the loaded group descriptions in alphabetical order. Any exception while reading them
    ''' gives an empty string rather than propagating to the caller.
    ''' </summary>
    <NotMapped()>
    Public ReadOnly Property GroupList As String
        Get
            Dim list As String = ""
            Try
                If Not WardGroups Is Nothing Then
                    ' Return comma-seperated list
                    list = String.Join(", ", WardGroups.OrderBy(Function(w) w.Description).Select(Function(w) w.Description))
                End If
            Catch ex As Exception
                list = ""
            End Try
            ' Keeps the first 100 characters and appends "...", so the result can be up to 103
            ' characters long; a 120-character join becomes 100 characters plus the ellipsis.
            If Len(list) > 100 Then
                list = Left(list, 100) + "..."
            End If
            Return list
        End Get
    End Property

    ''' <summary>
    ''' Sorts links by their dispensary's description and tags the automated default. For example,
    ''' links to "Main" (default) and "Annex" give "Annex, Main (Default)". A link whose Dispensary
    ''' is Nothing throws inside the Try, which empties the whole list.
    ''' </summary>
    <NotMapped()>
    Public ReadOnly Property DispensariesList As String
        Get
            Dim list As String = ""
            Try
                If Not Dispensaries Is Nothing Then
                    ' Return comma-seperated list
                    list = String.Join(", ", Dispensaries.OrderBy(Function(w) w.Dispensary.Description).Select(Function(w) w.Dispensary.Description & IIf(w.isAutomatedDefault, " (Default)", "")))
                End If
            Catch ex As Exception
                list = ""
            End Try
            If Len(list) > 100 Then
                list = Left(list, 100) + "..."
            End If
            Return list
        End Get
    End Property

    ''' <summary>
    ''' Overridable lets Entity Framework substitute proxies that load these collections. None has
    ''' an initializer, so on a plain new Ward they are Nothing, which the summary properties check.
    ''' </summary>
    Overridable Public Property Dispensaries As List(Of WardDispensary)
    Overridable Public Property WardGroups As List(Of WardGroup)
    Overridable Public Property Bags As List(Of Bag)
    Overridable Public Property UserWards As List(Of UserWard)
    Overridable Public Property WardStockList As List(Of WardStockItem)
    Overridable Public Property Drugs As List(Of WardDrug)

End Class

''' <summary>
''' Links one ward to one drug. DrugID is a string of at most 100 characters, and Stock defaults to
''' True.
''' </summary>
Public Class WardDrug
    Public Property WardDrugID As Integer
    Public Property WardID As Integer
    <MaxLength(100)>
    Public Property DrugID As String
    Public Property Stock As Boolean = True

    'Navigation
    Overridable Public Property Drug As Drug
    Overridable Public Property Ward As Ward

End Class

''' <summary>
''' Joins a ward to a dispensary. isAutomatedDefault is the flag that DispensariesList marks with
''' "(Default)".
''' </summary>
Public Class WardDispensary
    Public Property WardDispensaryID As Integer

    <Required>
    Public Property WardID As Integer

    <Required>
    Public Property DispensaryID As Integer

    <Required>
    Public Property isAutomatedDefault As Boolean

    'Navigation
    Overridable Public Property Dispensary As Dispensary
    Overridable Public Property Ward As Ward
End Class

Public Class WardGroup

    Public Property WardGroupID As Integer

    <Required>
    <Display(Name:="Description", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Description As String

    <Display(Name:="UsedForCollection", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property UsedForCollection As Boolean

    ''' <summary>
    ''' Sorting the times as strings is chronological because the validated HH:MM form is
    ''' zero-padded, so "09:30" comes before "14:00".
    ''' </summary>
    <NotMapped()>
    Public ReadOnly Property CollectionTimesList As String
        Get
            Dim list As String = ""
            Try
                If Not CollectionTimes Is Nothing Then
                    ' Return comma-seperated list
                    list = String.Join(", ", CollectionTimes.OrderBy(Function(w) w.CollectionTime).Select(Function(w) w.CollectionTime))
                End If
            Catch ex As Exception
                list = ""
            End Try
            If Len(list) > 100 Then
                list = Left(list, 100) + "..."
            End If
            Return list
        End Get
    End Property

    Overridable Public Property Wards As List(Of Ward)
    ''' <summary>
    ''' Starts as an empty list, so a new group reports an empty CollectionTimesList instead of
    ''' relying on the Nothing check.
    ''' </summary>
    Overridable Public Property CollectionTimes As List(Of WardGroupTime) = New List(Of WardGroupTime)
End Class

Public Class WardGroupTime
    Public Property WardGroupTimeID As Integer

    <Required>
    Public Property WardGroupID As Integer

    <Required>
    <MaxLength(5)>
    <Display(Name:="WardGroupTime", ResourceType:=GetType(My.Resources.DisplayResources))>
    <RegularExpression("([0-1][0-9]|[2][0-3]):([0-5][0-9])",
         ErrorMessage:="Invalid time. Please use HH:MM format.")>
    Public Property CollectionTime As String

    Overridable Public Property WardGroup As WardGroup

End Class

Public Class WardStockItem
    ''' <summary>
    ''' Without explicit values, WardStock is 0 and DispensaryStock is 1.
    ''' </summary>
    Public Enum StockItemType
        WardStock
        DispensaryStock
    End Enum

    <DatabaseGeneratedAttribute(DatabaseGeneratedOption.Identity)>
    Public Property WardStockItemID As Integer

    Public Property Type As StockItemType = StockItemType.WardStock

    <Display(Name:="Ward", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property WardID As Nullable(Of Integer) ' no longer required, use just the dispensary ID
    <Display(Name:="Dispensary", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property DispensaryID As Nullable(Of Integer)
    <Display(Name:="Drug", ResourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(100)>
    <Required>
    Public Property DrugID As String
    <Display(Name:="NoOfStockDoses", ResourceType:=GetType(My.Resources.DisplayResources))>
    <Required>
    Public Property NoOfStockDoses As Decimal = 0
    <Display(Name:="NoOfPatientDoses", ResourceType:=GetType(My.Resources.DisplayResources))>
    <Required>
    Public Property NoOfPatientDoses As Decimal = 0
    <Display(Name:="NoOfTTODoses", ResourceType:=GetType(My.Resources.DisplayResources))>
    <Required>
    Public Property NoOfTTODoses As Decimal = 0
    <Required>
    Public Property CanBeOrdered As Boolean = True

    ' For display purposes
    <NotMapped()>
    Public Property NoOfTransactions As Integer

    ''' <summary>
    ''' Runs a fresh query on every read, taking the latest Balance-type transaction date for this
    ''' item. With no such transaction, FirstOrDefault gives the default Date, and an exception
    ''' assigns Nothing, which is the same value. Callers therefore see the minimum Date in both
    ''' cases.
    ''' </summary>
    <NotMapped()>
    Public ReadOnly Property LastCheckDate As Date
        Get
            Dim checkDate As Date
            Try
                Using Context As New ApplicationDbContext
                    checkDate = (From t In Context.WardStockTransactions
                                Where t.WardStockItemID = Me.WardStockItemID And t.TransactionType = WardStockTransaction.TypeOfTransaction.Balance
                                Order By t.TransactionDate Descending
                                Select t.TransactionDate).FirstOrDefault
                End Using
            Catch ex As Exception
                checkDate = Nothing
            End Try
            Return checkDate
        End Get
    End Property
    'Nav props
    Overridable Public Property Ward As Ward
    Overridable Public Property Drug As Drug
    Overridable Public Property Dispensary As Dispensary
    ''' <summary>
    ''' Excluded from mapping and starting empty, so this list only holds what code adds at run time
    ''' and is never persisted.
    ''' </summary>
    <NotMapped()>
    Overridable Public Property Prescriptions As List(Of Prescription) = New List(Of Prescription)

End Class
