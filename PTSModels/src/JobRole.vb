' Entity model for a job role: a required description of at most 100 characters, plus collections
' linking it to activities, views, claims and permissions.
Imports System.Collections.Generic
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Newtonsoft.Json

Public Class JobRole
    Public Property JobRoleID As Integer

    <Required>
    <MaxLength(100, ErrorMessage:="The field Description can be a maximum of 100 characters long.")>
    Public Property Description As String
    Public Overridable Property Activities As List(Of Activity)

    ''' <summary>
    ''' Not stored in the database and left out of JSON; created empty so it is never Nothing on a
    ''' new instance.
    ''' </summary>
    <JsonIgnore>
    <NotMapped>
    Public Overridable Property UserViews As New List(Of UserView)

    <JsonIgnore>
    <NotMapped>
    Public Overridable Property Claims As New List(Of IdentityUserClaim)

    <JsonIgnore>
    Public Overridable Property PrescriptionTypeRolePermissions As New List(Of PrescriptionTypeRolePermission)

    <JsonIgnore>
    Public Overridable Property NoteRolePermissions As New List(Of NoteRolePermission)
End Class
