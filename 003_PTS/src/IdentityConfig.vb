Imports System.Security.Claims
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports Microsoft.AspNet.Identity.Owin
Imports Microsoft.Owin
Imports Microsoft.Owin.Security
Imports PTSModels

''' <summary>
''' Sends Identity's mails (confirmation, password reset) through the site's mail settings.
''' </summary>
Public Class EmailService
    Implements IIdentityMessageService

    Public Function SendAsync(message As IdentityMessage) As Task Implements IIdentityMessageService.SendAsync
        If Messaging.SendEMail(message.Destination, message.Subject, message.Body) <> PrescriptionNote.NoteMessageStatus.Sent Then
            Throw New InvalidOperationException("The e-mail to " & message.Destination & " could not be sent.")
        End If
        Return Task.FromResult(0)
    End Function
End Class

Public Class ApplicationUserManager
    Inherits UserManager(Of PTSUser)

    Public Sub New(store As IUserStore(Of PTSUser))
        MyBase.New(store)
    End Sub

    ''' <summary>
    ''' One manager per OWIN request, on that request's ApplicationDbContext.
    ''' </summary>
    Public Shared Function Create(options As IdentityFactoryOptions(Of ApplicationUserManager), context As IOwinContext) As ApplicationUserManager
        Dim manager = New ApplicationUserManager(New UserStore(Of PTSUser)(context.Get(Of ApplicationDbContext)()))
        manager.UserValidator = New UserValidator(Of PTSUser)(manager) With {.AllowOnlyAlphanumericUserNames = False, .RequireUniqueEmail = False}
        manager.UserLockoutEnabledByDefault = True
        manager.DefaultAccountLockoutTimeSpan = TimeSpan.FromMinutes(5)
        manager.MaxFailedAccessAttemptsBeforeLockout = 5
        manager.EmailService = New EmailService()
        If options.DataProtectionProvider IsNot Nothing Then
            manager.UserTokenProvider = New DataProtectorTokenProvider(Of PTSUser)(options.DataProtectionProvider.Create("ASP.NET Identity"))
        End If
        Return manager
    End Function
End Class

Public Class ApplicationSignInManager
    Inherits SignInManager(Of PTSUser, String)

    Public Sub New(userManager As ApplicationUserManager, authenticationManager As IAuthenticationManager)
        MyBase.New(userManager, authenticationManager)
    End Sub

    Public Overrides Function CreateUserIdentityAsync(user As PTSUser) As Task(Of ClaimsIdentity)
        Return user.GenerateUserIdentityAsync(UserManager)
    End Function

    Public Shared Function Create(options As IdentityFactoryOptions(Of ApplicationSignInManager), context As IOwinContext) As ApplicationSignInManager
        Return New ApplicationSignInManager(context.GetUserManager(Of ApplicationUserManager)(), context.Authentication)
    End Function
End Class
