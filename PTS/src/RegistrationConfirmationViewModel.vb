''' <summary>
''' A self-registered user awaiting approval, with the choices an administrator may make for them.
''' </summary>
Public Class RegistrationConfirmationViewModel
    Public Enum RegistrationTypes
        ConfirmUser
        DeleteUser
        AllocateLogonToExistingUser
    End Enum

    ''' <summary>
    ''' The registered user's Id.
    ''' </summary>
    Public Property RegistrationConfirmationViewModelId As String
    Public Property Name As String
    Public Property WindowsLogon As String
    Public Property RegistrationType As RegistrationTypes
    ''' <summary>
    ''' The existing user that receives the Windows logon when RegistrationType is AllocateLogonToExistingUser.
    ''' </summary>
    Public Property AssociatedUserId As String
    Public Property RegistrationOptions As New List(Of RegistrationOption)
End Class

Public Class RegistrationOption
    Public Property RegistrationType As RegistrationConfirmationViewModel.RegistrationTypes
    Public Property Description As String
    Public Property AssociatedUserId As String
End Class
