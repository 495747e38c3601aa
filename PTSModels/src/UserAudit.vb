' Records one login, failed login or logout for a user, with user id, name, time, client IP
' address and event kind. DataAnnotations attributes mark the required fields and cap string
' lengths, and each event kind gets a display label from the resource file.
Imports System.ComponentModel.DataAnnotations

Public Class UserAudit

    Public Enum UserAuditEventType
        <Display(Name:="UserAuditFormsLogin", ResourceType:=GetType(My.Resources.DisplayResources))>
        FormsLogin
        <Display(Name:="UserAuditWindowsLogin", ResourceType:=GetType(My.Resources.DisplayResources))>
        WindowsLogin
        <Display(Name:="UserAuditFailedFormsLogin", ResourceType:=GetType(My.Resources.DisplayResources))>
        FailedFormsLogin
        <Display(Name:="UserAuditFailedWindowsLogin", ResourceType:=GetType(My.Resources.DisplayResources))>
        FailedWindowsLogin
        <Display(Name:="UserAuditLogout", ResourceType:=GetType(My.Resources.DisplayResources))>
        Logout
    End Enum

    Public Property UserAuditID As Integer
    <Required, MaxLength(128)> Public Property PTSUserID As String
    <Required, MaxLength(150)> Public Property UserName As String
    ''' <summary>
    ''' Defaults to the local time when the object is constructed, not when it is saved.
    ''' </summary>
    <Required> Public Property [DateTime] As Date = Date.Now
    <Required, MaxLength(100)> Public Property IpAddress As String
    <Required> Public Property AuditEvent As UserAuditEventType
    Public Overridable Property PTSUser As PTSUser

End Class
