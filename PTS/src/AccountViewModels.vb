' These view models carry the account screens' form data (login, sending and verifying a
' two-factor code, forgotten and reset passwords, registration, external login) between views and
' controller actions. They hold no logic: all validation is declared with DataAnnotations
' attributes, which MVC model binding evaluates into ModelState before an action reads the values.
' Display attributes that name a ResourceType take their label text from
' My.Resources.DisplayResources by key; the others use the literal text. Classes with explicit
' backing fields and those with auto-properties behave the same.
Imports System.ComponentModel.DataAnnotations

Public Class ExternalLoginListViewModel

    Private _ReturnUrl As String

    Public Property ReturnUrl() As String
        Get
            Return _ReturnUrl
        End Get
        Set(value As String)
            _ReturnUrl = value
        End Set
    End Property
End Class

Public Class SendCodeViewModel

    Private _SelectedProvider As String

    ''' <summary>
    ''' Providers is a collection of SelectListItem, the item type MVC drop-down helpers render,
    ''' while SelectedProvider receives the posted choice as a plain string.
    ''' </summary>
    Private _Providers As ICollection(Of System.Web.Mvc.SelectListItem)

    Private _ReturnUrl As String

    Private _RememberMe As Boolean

    Public Property SelectedProvider() As String
        Get
            Return _SelectedProvider
        End Get
        Set(value As String)
            _SelectedProvider = value
        End Set
    End Property

    Public Property Providers() As ICollection(Of System.Web.Mvc.SelectListItem)
        Get
            Return _Providers
        End Get
        Set(value As ICollection(Of System.Web.Mvc.SelectListItem))
            _Providers = value
        End Set
    End Property

    Public Property ReturnUrl() As String
        Get
            Return _ReturnUrl
        End Get
        Set(value As String)
            _ReturnUrl = value
        End Set
    End Property

    Public Property RememberMe() As Boolean
        Get
            Return _RememberMe
        End Get
        Set(value As Boolean)
            _RememberMe = value
        End Set
    End Property
End Class

Public Class VerifyCodeViewModel

    Private _Provider As String

    Private _Code As String

    Private _ReturnUrl As String

    Private _RememberBrowser As Boolean

    Private _RememberMe As Boolean

    ''' <summary>
    ''' Only Provider and Code are Required, so a post missing either fails model validation; the
    ''' Boolean fields start False when nothing is posted.
    ''' </summary>
    <Required>
    Public Property Provider() As String
        Get
            Return _Provider
        End Get
        Set(value As String)
            _Provider = value
        End Set
    End Property

    <Required>
    <Display(Name:="Code")>
    Public Property Code() As String
        Get
            Return _Code
        End Get
        Set(value As String)
            _Code = value
        End Set
    End Property

    Public Property ReturnUrl() As String
        Get
            Return _ReturnUrl
        End Get
        Set(value As String)
            _ReturnUrl = value
        End Set
    End Property

    <Display(Name:="Remember this browser?")>
    Public Property RememberBrowser() As Boolean
        Get
            Return _RememberBrowser
        End Get
        Set(value As Boolean)
            _RememberBrowser = value
        End Set
    End Property

    Public Property RememberMe() As Boolean
        Get
            Return _RememberMe
        End Get
        Set(value As Boolean)
            _RememberMe = value
        End Set
    End Property
End Class

Public Class ForgotViewModel

    Private _UserName As String

    <Required>
    <Display(Name:="UserNameOrEMail", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(value As String)
            _UserName = value
        End Set
    End Property
End Class

Public Class LoginViewModel
    Private _UserName As String

    Private _Password As String

    Private _RememberMe As Boolean

    ''' <summary>
    ''' The label tells users a barcode is accepted here too, but the property does no parsing; both
    ''' forms arrive as the same string.
    ''' </summary>
    <Required>
    <Display(Name:="User Name / Barcode")>
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(value As String)
            _UserName = value
        End Set
    End Property

    <Required>
    <DataType(DataType.Password)>
    <Display(Name:="Password")>
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(value As String)
            _Password = value
        End Set
    End Property

    <Display(Name:="Remember me?")>
    Public Property RememberMe() As Boolean
        Get
            Return _RememberMe
        End Get
        Set(value As Boolean)
            _RememberMe = value
        End Set
    End Property
End Class

Public Class RegisterViewModel
    ''' <summary>
    ''' Auto-properties are used from here on, with the same binding behaviour as the backing-field
    ''' classes above.
    ''' </summary>
    <Required>
    <Display(Name:="Name", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Name As String
    <Required>
    <EmailAddress>
    <Display(Name:="EMail", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Email As String
    <Required>
    <DataType(DataType.Password)>
    <Display(Name:="Password")>
    Public Property Password As String
    <DataType(DataType.Password)>
    <Display(Name:="Confirm password")>
    <Compare("Password")>
    Public Property ConfirmPassword As String
    ''' <summary>
    ''' WindowsLogon has no attributes and is optional.
    ''' </summary>
    Public Property WindowsLogon As String
    ''' <summary>
    ''' Comma-separated ward IDs, one of which is DefaultWardID.
    ''' </summary>
    <Required>
    Public Property WardIDs As String
    ''' <summary>
    ''' Nothing in this class checks that DefaultWardID is one of the WardIDs, or even that it is
    ''' set. For example, WardIDs "3,7,12" with DefaultWardID "9" passes model validation, so code
    ''' that reads this model must enforce the rule itself.
    ''' </summary>
    Public Property DefaultWardID As String
End Class

Public Class ResetPasswordViewModel
    <Required>
    <Display(Name:="UserNameOrEMail", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property UserName As String
    <Required>
    <DataType(DataType.Password)>
    <Display(Name:="Password")>
    Public Property Password As String
    <DataType(DataType.Password)>
    <Display(Name:="Confirm password")>
    <Compare("Password")>
    Public Property ConfirmPassword As String
    ''' <summary>
    ''' Code has no attributes, so an empty or missing value still passes model validation.
    ''' </summary>
    Public Property Code As String
End Class

Public Class ExternalLoginConfirmationViewModel
    ''' <summary>
    ''' Email here is Required but has no EmailAddress check, unlike RegisterViewModel. Its label
    ''' comes from the EMail resource key.
    ''' </summary>
    <Required>
    <Display(Name:="EMail", ResourceType:=GetType(My.Resources.DisplayResources))>
    Public Property Email As String
End Class
