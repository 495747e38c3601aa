' Holds the form data for creating a user account together with a witness's identity and password,
' and declares its validation through data-annotation attributes. Most labels are looked up by key
' in DisplayResources, so each Display Name value is a resource key, not shown text.
Imports System.ComponentModel.DataAnnotations
Public Class CDCreateUserViewModel
    <Required>
    <MaxLength(256)>
    <Display(Name:="EPrescribingID", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property CDCreateUserViewModelID As String
    <Required>
    <MaxLength(150)>
    <Display(Name:="FullName", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Name As String
    <Required>
    <EmailAddress>
    <MaxLength(256)>
    <Display(Name:="EMail", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property EMail As String
    ''' <summary>
    ''' Plain Integer with no attribute, so a missing selection binds as 0 rather than Nothing.
    ''' </summary>
    Public Property WardID As Integer
    Public Property JobRoleID As Integer
    ''' <summary>
    ''' Length must be 6 to 100, so a 5-character number fails MinLength, and an empty or
    ''' whitespace-only value fails Required.
    ''' </summary>
    <MinLength(6, ErrorMessage:="The field Professional Reg. No. must be at least 6 character long.")>
    <Required(AllowEmptyStrings:=False)>
    <MaxLength(100, ErrorMessage:="The field Professional Reg. No. can be a maximum of 100 characters long.")>
    <Display(Name:="ProfRegNo", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property ProfRegNo As String
    <Required>
    <Display(Name:="Password", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Password As String
    ''' <summary>
    ''' This field has no Display attribute, so validation messages name it by its property name.
    ''' </summary>
    <Required>
    <MaxLength(256)>
    Public Property WitnessID As String
    <Required>
    <MaxLength(150)>
    <Display(Name:="WitnessedBy", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property WitnessName As String
    <Required>
    <Display(Name:="WitnessPassword", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property WitnessPassword As String
    ''' <summary>
    ''' Nullable, so an unanswered checkbox stays Nothing and fails Required, with the message taken
    ''' from the ConfirmCDSOP resource.
    ''' </summary>
    <Required(ErrorMessageResourceName:="ConfirmCDSOP", ErrorMessageResourceType:=GetType(My.Resources.DisplayResources))>
    <Display(Name:="ReadCDSOP", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property ReadCDSOP As Boolean?
    Public Property CDSOPURL As String = ""
    Public Overridable Property Ward As Ward
    Public Overridable Property JobRole As JobRole
End Class
