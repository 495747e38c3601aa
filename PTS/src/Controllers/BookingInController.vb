' Part of an MVC controller class that holds one ApplicationDbContext for the controller.
Imports System.Data.Entity
Imports System.Reflection.Emit
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports PTS.Utilities
Imports PTSModels
Imports PTSModels.Helpers

Namespace Controllers
    Partial Public Class BookingInController
        Inherits System.Web.Mvc.Controller

        ''' <summary>
        ''' Created with each controller instance, so the context lasts as long as that controller
        ''' object.
        ''' </summary>
        Private db As New ApplicationDbContext


    End Class

End Namespace
