' Ties a user to a homepage tab with a tab order and a default flag, and adds two computed
' properties that are not stored. The description property swaps the [DEFAULTWARDORDISP]
' placeholder in the tab's description for the description of the user's default dispensary or
' ward. The DISPENSARYSTAFF claim decides which one is used. The filters property asks the
' database context for a filter summary. Both open a new ApplicationDbContext on every read.
Imports System.ComponentModel.DataAnnotations
Imports Newtonsoft.Json
Imports System.ComponentModel.DataAnnotations.Schema

Public Class UserView
    <Required>
    Public Property UserViewID As Integer
    <Required, MaxLength(128)>
    Public Property PTSUserID As String
    Public Property HomepageTabID As Integer
    <Required>
    <Display(Name:="IsDefault", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property IsDefault As Boolean = False
    <Required>
    <Display(Name:="TabIndex", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property TabIndex As Integer = 1
    ''' <summary>
    ''' Returns an empty string when no tab is loaded, and the tab's unchanged description on any
    ''' error.
    ''' </summary>
    <NotMapped>
    Public ReadOnly Property UserViewDescription As String
        Get
            If Not IsNothing(HomepageTab) Then
                Try
                    ' Only descriptions containing the placeholder cause a database lookup.
                    If HomepageTab.Description.Contains("[DEFAULTWARDORDISP]") Then
                        Dim kwdesc As String = ""
                        Using ctx As New ApplicationDbContext
                            Dim user = ctx.GetUserDetails(PTSUserID, False)
                            If Not IsNothing(user) Then
                                ' Dispensary staff get their default dispensary's description, and
                                ' all other users get their default ward's.
                                If ctx.GetUserClaimValue(user, "DISPENSARYSTAFF") Then
                                    Try 'user default dispensary
                                        kwdesc = user.UserDispensaries.Where(Function(d) d.isDefault).Select(Function(d) d.Dispensary).Select(Function(desc) desc.Description).FirstOrDefault
                                    Catch ex As Exception
                                        kwdesc = "[Users default Dispensary]"
                                    End Try
                                Else
                                    Try 'user default ward
                                        kwdesc = user.UserWards.Where(Function(d) d.IsDefault).Select(Function(d) d.Ward).Select(Function(desc) desc.Description).FirstOrDefault
                                    Catch ex As Exception
                                        kwdesc = "[Users default Ward]"
                                    End Try
                                End If
                                ' FirstOrDefault gives Nothing when no default is set, which
                                ' leaves the placeholder in place. When the lookup throws, the
                                ' fallback text from the catch replaces the placeholder instead.
                                If Not IsNothing(kwdesc) Then
                                    Return HomepageTab.Description.Replace("[DEFAULTWARDORDISP]", kwdesc)
                                End If
                                Return HomepageTab.Description
                            End If
                            Return HomepageTab.Description
                        End Using
                    End If
                    Return HomepageTab.Description 'return standard description
                Catch ex As Exception
                    Return HomepageTab.Description
                End Try
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Computed through a fresh context on every read, keyed by this view's id and its user id.
    ''' </summary>
    <NotMapped>
    Public ReadOnly Property UserviewFilters As String
        Get
            Using ctx As New ApplicationDbContext
                Return ctx.GetUserViewFilterDescription(UserViewID, PTSUserID, True)
            End Using
        End Get
    End Property
    ''' <summary>
    ''' JsonIgnore keeps the user and tab objects out of the serialized output.
    ''' </summary>
    <JsonIgnore> Public Overridable Property PTSUser As PTSUser
    <JsonIgnore> Public Overridable Property HomepageTab As HomepageTab
End Class
