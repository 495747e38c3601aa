' Identity user entity extended with profile fields, default booking-in selections and links to
' dispensaries, wards, views, audits and password history. DispOrWardList builds a summary of the
' user's allocations from the DISPENSARYSTAFF claim and the loaded navigation lists.
' GenerateUserIdentityAsync creates the cookie identity and adds display, dispensary, job role
' and, for users with BOOKIN, default booking-in claims.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Security.Claims
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework

Public Class PTSUser
Inherits IdentityUser
    <Required()>
    <MaxLength(150)>
    <Display(Name:="Name", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Name As String
    <MaxLength(100, ErrorMessage:="The field Professional Reg. No. can be a maximum of 100 characters long.")>
    <Display(Name:="ProfRegNo", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property ProfRegNo As String
    <Display(Name:="ReceiveAlerts", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property ReceiveDispensaryNotifications As Boolean
    <Display(Name:="DefaultPrinter", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property DefaultBookinPrinterID As Integer?
    <Display(Name:="DefaultType", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property DefaultBookinPrescriptionTypeID As Integer?
    <Display(Name:="DefaultWard", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property DefaultBookinWardID As Integer?
    <Display(Name:="JobRole", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property JobRoleID As Integer
    <Display(Name:="EPrescribingID", ResourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(100, ErrorMessage:="The field E-Prescribing ID can be a maximum of 100 characters long.")>
    Public Property EPrescribingID As String
    ''' <summary>
    ''' Computed for display only and not stored in the database.
    ''' </summary>
    <NotMapped>
    Public ReadOnly Property DispOrWardList As String
        Get
            Dim Allocations As String = ""

            Try
                ' A DISPENSARYSTAFF claim of "True" lists dispensaries; a missing claim or any
                ' other value lists wards.
                If Me.Claims.Where(Function(x) x.ClaimType = "DISPENSARYSTAFF").Select(Function(y) y.ClaimValue).FirstOrDefault = "True" Then
                    Dim DispList As String = ", "
                    ' Descriptions are sorted and comma-joined, so "B" and "A" give "A, B"; if a
                    ' navigation list is Nothing the LINQ call throws and the Catch returns an
                    ' empty string.
                    Allocations = String.Join(DispList, Me.UserDispensaries.OrderBy(Function(x) x.Dispensary.Description).Select(Function(y) y.Dispensary.Description))
                Else
                    Dim WardList As String = ", "
                    Allocations = String.Join(WardList, Me.UserWards.OrderBy(Function(x) x.Ward.Description).Select(Function(y) y.Ward.Description))
                End If
            Catch ex As Exception
                Allocations = ""
            End Try

            ' Keeps the first 100 characters and appends "...", so the result never exceeds 103
            ' characters.
            If Len(Allocations) > 100 Then
                Allocations = Left(Allocations, 100) + "..."
            End If

            Return Allocations
        End Get
    End Property
    ''' <summary>
    ''' New users start with the current local time as their password date.
    ''' </summary>
    Public Property PasswordDate As Date = Date.Now
    Public Property IsTemplate As Boolean = False
    Public Property TemplateUsedOnCreation As Integer
    Public Property PTSActiveDirectoryToJobRoleMapID As Integer = 0
    <ForeignKey("DefaultBookinPrinterID")>
    Public Overridable Property DefaultBookinPrinter As Printer
    <ForeignKey("DefaultBookinPrescriptionTypeID")>
    Public Overridable Property DefaultBookinPrescriptionType As PrescriptionType
    <ForeignKey("DefaultBookinWardID")>
    Public Overridable Property DefaultBookinWard As Ward
    Public Overridable Property JobRole As JobRole
    Public Overridable Property UserDispensaries As List(Of UserDispensary)
    Public Overridable Property UserWards As List(Of UserWard)
    ''' <summary>
    ''' Only UserViews starts as an empty list; the other collections stay Nothing until filled or
    ''' loaded.
    ''' </summary>
    Public Overridable Property UserViews As List(Of UserView) = New List(Of UserView)
    Public Overridable Property UserAudits As List(Of UserAudit)
    <ForeignKey("PTSUserID")>
    Public Overridable Property PasswordHistory As List(Of PTSUserPassword)
    Public Async Function GenerateUserIdentityAsync(ByVal manager As UserManager(Of PTSUser)) As Task(Of ClaimsIdentity)
        ' Note the authenticationType must match the one defined in CookieAuthenticationOptions.AuthenticationType
        Dim userIdentity = Await manager.CreateIdentityAsync(Me, DefaultAuthenticationTypes.ApplicationCookie)
        ' Add custom user claims here
        Try
            userIdentity.AddClaim(New Claim("DisplayName", Me.Name))
            ' With no dispensary marked default, FirstOrDefault yields the default value of the ID
            ' type, and that is what goes into the claim.
            userIdentity.AddClaim(New Claim("DefaultDispensaryId", Me.UserDispensaries.Where(Function(u) u.isDefault).Select(Function(u) u.Dispensary.DispensaryID).FirstOrDefault))
            userIdentity.AddClaim(New Claim("JobRoleID", Me.JobRoleID))
            ' This check reads the claims CreateIdentityAsync has already loaded for the user, so
            ' booking-in defaults are added only when the BOOKIN claim is "True".
            If userIdentity.Claims.Where(Function(c) c.Type = "BOOKIN").Select(Function(c) c.Value).FirstOrDefault = "True" Then
                ' just set the Printer ID Claim so we can check quickly before displaying the prints
                If Not IsNothing(Me.DefaultBookinPrinter) Then
                    ' Each default claim is added only when its navigation property is loaded and
                    ' not Nothing.
                    userIdentity.AddClaim(New Claim("BookingInDefaultPrinterId", Me.DefaultBookinPrinter.PrinterID))
                End If
                If Not IsNothing(Me.DefaultBookinPrescriptionType) Then
                    userIdentity.AddClaim(New Claim("BookingInDefaultPrescriptionTypeId", Me.DefaultBookinPrescriptionType.PrescriptionTypeID))
                End If
                If Not IsNothing(Me.DefaultBookinWard) Then
                    userIdentity.AddClaim(New Claim("BookingInDefaultWardId", Me.DefaultBookinWard.WardID))
                End If
            End If
        Catch ex As Exception
        End Try

        ' If any claim step throws, the empty Catch stops adding further claims and the identity
        ' returns with those added so far.
        Return userIdentity
    End Function

End Class
