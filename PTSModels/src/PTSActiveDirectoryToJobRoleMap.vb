' Maps a directory principal name, with a priority, to a job role and a set of ward or dispensary
' ids. Dispensaries and Wards are NotMapped, so they are not stored with the row. DispensaryStaff
' reads the database on every access.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

Public Class PTSActiveDirectoryToJobRoleMap
    Public Property PTSActiveDirectoryToJobRoleMapID As Integer
    <Required>
    <MaxLength(100)>
    Public Property ADPrincipleName As String
    <Required>
    Public Property Priority As Integer
    <Required>
    Public Property JobRoleID As Integer
    <Required>
    Public Property WardOrDispensaryIds As String
    <Required>
    Public Property DefaultWardOrDispensaryID As Integer
    Public Overridable Property JobRole As JobRole
    <System.ComponentModel.DataAnnotations.Schema.NotMapped>
    Public Overridable Property Dispensaries As New List(Of Dispensary)
    <System.ComponentModel.DataAnnotations.Schema.NotMapped>
    Public Overridable Property Wards As New List(Of Ward)

    ''' <summary>
    ''' Loads the template user named "TEMPLATE" plus JobRoleID (e.g. JobRoleID 3 gives "TEMPLATE3")
    ''' and returns its DISPENSARYSTAFF claim.
    ''' </summary>
    Public ReadOnly Property DispensaryStaff As Boolean
        Get
            Using context As New ApplicationDbContext
                Try
                    Dim user As PTSUser = context.GetUserDetails("TEMPLATE" & JobRoleID.ToString(), False)
                    Return context.GetUserClaimValue(user, "DISPENSARYSTAFF")
                Catch ex As Exception
                    ' A failed lookup reads as not dispensary staff.
                    Return False
                End Try
            End Using
        End Get
    End Property


End Class
