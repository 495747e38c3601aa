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

    ''' <summary>
    ''' The mail is sent synchronously before any task exists, so a failure throws straight out of
    ''' this call rather than coming back as a faulted task.
    ''' </summary>
    Public Function SendAsync(message As IdentityMessage) As Task Implements IIdentityMessageService.SendAsync
        ' Any status other than Sent counts as a failure, so Identity flows that send mail
        ' (confirmation, reset, e-mail codes) stop with an exception instead of going on as if the
        ' mail had gone.
        If Messaging.SendEMail(message.Destination, message.Subject, message.Body) <> PrescriptionNote.NoteMessageStatus.Sent Then
            Throw New InvalidOperationException("The e-mail to " & message.Destination & " could not be sent.")
        End If
        ' Returns an already completed task, because the sending finished above.
        Return Task.FromResult(0)
    End Function
End Class

''' <summary>
''' Sends Identity's text messages (two-factor codes) through the site's text message settings.
''' </summary>
Public Class SmsService
    Implements IIdentityMessageService

    Public Function SendAsync(message As IdentityMessage) As Task Implements IIdentityMessageService.SendAsync
        Dim errorText As String = ""
        ' Any status other than Sent throws, and the exception message carries errorText as it
        ' stands after the call.
        If Messaging.SendText(message.Destination, message.Body, errorText) <> PrescriptionNote.NoteMessageStatus.Sent Then
            Throw New InvalidOperationException("The text message to " & message.Destination & " could not be sent: " & errorText)
        End If
        Return Task.FromResult(0)
    End Function
End Class

''' <summary>
''' A UserManager for PTSUser; Create builds and configures one for each OWIN request.
''' </summary>
Public Class ApplicationUserManager
    Inherits UserManager(Of PTSUser)

    Public Sub New(store As IUserStore(Of PTSUser))
        MyBase.New(store)
    End Sub

    ''' <summary>
    ''' One manager per OWIN request, on that request's ApplicationDbContext.
    ''' </summary>
    Public Shared Function Create(options As IdentityFactoryOptions(Of ApplicationUserManager), context As IOwinContext) As ApplicationUserManager
        ' The store is given the ApplicationDbContext already held by this OWIN context, so
        ' ApplicationDbContext.Create must be registered before this factory, as
        ' Startup.ConfigureAuth does.
        Dim manager = New ApplicationUserManager(New UserStore(Of PTSUser)(context.Get(Of ApplicationDbContext)()))
        ' User names may hold characters other than letters and digits, and two users may share
        ' the same e-mail address.
        manager.UserValidator = New UserValidator(Of PTSUser)(manager) With {.AllowOnlyAlphanumericUserNames = False, .RequireUniqueEmail = False}
        ' New users get lockout enabled, so five failed sign-ins lock the account for five
        ' minutes.
        manager.UserLockoutEnabledByDefault = True
        manager.DefaultAccountLockoutTimeSpan = TimeSpan.FromMinutes(5)
        manager.MaxFailedAccessAttemptsBeforeLockout = 5
        ' A two-factor code goes by e-mail or by text, to a confirmed address or number.
        manager.RegisterTwoFactorProvider("Email Code", New EmailTokenProvider(Of PTSUser) With {.Subject = "Security code", .BodyFormat = "Your security code is {0}"})
        ' The token providers hand their messages to manager.EmailService and manager.SmsService,
        ' which are set just below; {0} is replaced by the generated code.
        manager.RegisterTwoFactorProvider("Phone Code", New PhoneNumberTokenProvider(Of PTSUser) With {.MessageFormat = "Your security code is {0}"})
        manager.EmailService = New EmailService()
        manager.SmsService = New SmsService()
        ' With no data protection provider, no UserTokenProvider is set, so calls that need user
        ' tokens, such as password reset or e-mail confirmation, cannot produce them.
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

    ''' <summary>
    ''' Sign-in builds its claims with PTSUser.GenerateUserIdentityAsync, the same method the cookie
    ''' validator in Startup uses when it regenerates an identity, so both paths issue the same
    ''' claims.
    ''' </summary>
    Public Overrides Function CreateUserIdentityAsync(user As PTSUser) As Task(Of ClaimsIdentity)
        Return user.GenerateUserIdentityAsync(UserManager)
    End Function

    Public Shared Function Create(options As IdentityFactoryOptions(Of ApplicationSignInManager), context As IOwinContext) As ApplicationSignInManager
        ' Takes the user manager already stored in this OWIN context, so
        ' ApplicationUserManager.Create must be registered before this factory.
        Return New ApplicationSignInManager(context.GetUserManager(Of ApplicationUserManager)(), context.Authentication)
    End Function
End Class
