' Defines a status-screen message with its text, audience type, placement, duration, active flag
' and an optional filter limiting it to certain dispensaries or wards. The filter is kept as a
' comma-separated string of integer IDs. The read-only FilterValuesList property turns those IDs
' into readable text by opening its own database context and looking up the matching descriptions.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.ComponentModel
Imports System.Web
Imports System.Web.Mvc

Public Class StatusScreenMessage
    ''' <summary>
    ''' The defaults give an active, unfiltered patient message in the large centre position, shown
    ''' for 10 seconds; empty strings keep the text fields non-null.
    ''' </summary>
    Public Sub New()
        Me.MessageText = ""
        Me.MessageType = MessageTypes.Patient
        Me.MessageFilter = MessageFilterTypes.None
        Me.MessageFilterValues = ""
        Me.Active = True
        Me.MessagePosition = MessagePositions.LargeCenter
        Me.SecondsDuration = 10
    End Sub
    Public Property StatusScreenMessageID As Integer
    ''' <summary>
    ''' AllowHtml lets ASP.NET MVC bind markup in this field without request validation rejecting
    ''' it.
    ''' </summary>
    <Required, Display(Name:="MessageText", ResourceType:=GetType(My.Resources.DisplayResources)), AllowHtml()>
    Public Property MessageText As String
    <Display(Name:="MessageType", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property MessageType As MessageTypes
    <Display(Name:="MessageFilter", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property MessageFilter As MessageFilterTypes
    ''' <summary>
    ''' Holds comma-separated integer IDs, such as "3,7"; how they are read depends on
    ''' MessageFilter.
    ''' </summary>
    <Display(Name:="MessageFilterValues", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property MessageFilterValues As String
    <Display(Name:="Active", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Active As Boolean
    <Display(Name:="MessagePosition", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property MessagePosition As MessagePositions
    <Display(Name:="SecondsDuration", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property SecondsDuration As Integer
    Public Enum MessageTypes
        <Display(Name:="MessageTypesStaff", ResourceType:=GetType(My.Resources.DisplayResources))>
        Staff = 0
        <Display(Name:="MessageTypesExternal", ResourceType:=GetType(My.Resources.DisplayResources))>
        External = 1
        <Display(Name:="MessageTypesPatient", ResourceType:=GetType(My.Resources.DisplayResources))>
        Patient = 2
        <Display(Name:="MessageTypesPorter", ResourceType:=GetType(My.Resources.DisplayResources))>
        Porter = 3
    End Enum
    ''' <summary>
    ''' With None, FilterValuesList returns empty text whatever the values hold.
    ''' </summary>
    Public Enum MessageFilterTypes
        None = 0
        Dispensary = 1
        Ward = 2
    End Enum
    Public Enum MessagePositions
        <Display(Name:="MessagePositionLargeCenter", ResourceType:=GetType(My.Resources.DisplayResources))>
        LargeCenter = 0
        <Display(Name:="MessagePositionSmallCenter", ResourceType:=GetType(My.Resources.DisplayResources))>
        SmallCenter = 1
        <Display(Name:="MessagePositionTopLeft", ResourceType:=GetType(My.Resources.DisplayResources))>
        TopLeft = 2
        <Display(Name:="MessagePositionTopCenter", ResourceType:=GetType(My.Resources.DisplayResources))>
        TopCenter = 3
        <Display(Name:="MessagePositionTopRight", ResourceType:=GetType(My.Resources.DisplayResources))>
        TopRight = 4
        <Display(Name:="MessagePositionBottomLeft", ResourceType:=GetType(My.Resources.DisplayResources))>
        BottomLeft = 5
        <Display(Name:="MessagePositionBottomCenter", ResourceType:=GetType(My.Resources.DisplayResources))>
        BottomCenter = 6
        <Display(Name:="MessagePositionBottomRight", ResourceType:=GetType(My.Resources.DisplayResources))>
        BottomRight = 7
        <Display(Name:="MessagePositionWideTop", ResourceType:=GetType(My.Resources.DisplayResources))>
        WideTop = 8
        <Display(Name:="MessagePositionWideCenter", ResourceType:=GetType(My.Resources.DisplayResources))>
        WideCenter = 9
        <Display(Name:="MessagePositionWideBottom", ResourceType:=GetType(My.Resources.DisplayResources))>
        WideBottom = 10
    End Enum
    ''' <summary>
    ''' NotMapped keeps this computed text out of the database, and every read queries the database
    ''' again.
    ''' </summary>
    <NotMapped>
    Public ReadOnly Property FilterValuesList As String
        Get
            Try
                ' An empty filter string returns empty text without touching the database.
                If MessageFilterValues = "" Then Return ""
                ' Each part is converted with CInt, so "3,7" gives {3, 7}; a non-numeric or empty
                ' part, as in "3,", throws and ends in the catch.
                Dim FilterValuesDecodedList = (From c In MessageFilterValues.Split(","c) Select CInt(c)).ToList
                If IsNothing(FilterValuesDecodedList) Then Return ""
                ' A new context is opened and disposed on every read, so callers need not supply
                ' one.
                Using dbc As New ApplicationDbContext
                    Select Case MessageFilter
                        Case MessageFilterTypes.Dispensary
                            ' Matching runs against the Dispensaries set: descriptions for IDs 3
                            ' and 7 are joined with ", ", and IDs with no row are skipped.
                            Dim DispensaryFilter = (From c In dbc.Dispensaries Where (FilterValuesDecodedList.Any(Function(x) x = c.DispensaryID)) Select c.Description).ToList
                            Return String.Join(", ", DispensaryFilter)
                        Case MessageFilterTypes.Ward
                            ' The same lookup as above, run against wards.
                            Dim WardFilter = (From c In dbc.Wards Where (FilterValuesDecodedList.Any(Function(x) x = c.WardID)) Select c.Description).ToList
                            Return String.Join(", ", WardFilter)
                        Case Else
                            Return ""
                    End Select
                End Using
            Catch ex As Exception
                ' Any failure, from bad IDs to database errors, returns empty text instead of
                ' throwing.
                Return ""
            End Try
        End Get
    End Property

End Class
