Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

Public Class CDKeyHandoverEntry
    Public Property CDKeyHandoverEntryID As Integer
    <Required>
    Public Property HandoverDate As Date
    ''' <summary>
    ''' Both are nullable, so the ward link, the dispensary link or both may be absent.
    ''' </summary>
    Public Property WardID As Integer?
    Public Property DispensaryID As Integer?
    <Required>
    <MaxLength(128)>
    Public Property GiverID As String
    <Required>
    <MaxLength(128)>
    Public Property RecipientID As String

    Public Overridable Property Ward As Ward
    Public Overridable Property Dispensary As Dispensary
    'Not worth the effort to add the PTSUserIDs as well, just the AspNetUserIds as that's all we need

    <ForeignKey("GiverID")>
    Public Overridable Property Giver As PTSUser
    <ForeignKey("RecipientID")>
    Public Overridable Property Recipient As PTSUser
End Class
