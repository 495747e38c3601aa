Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports PTSModels

Partial Public Class HomeController
    Inherits Controller

    ' GET: /Home/Index
    ' The signed-in user's homepage tabs; each tab loads its content from LoadPrescriptions or
    ' LoadEvents and is kept up to date through the HomepageHub.
    <Authorize>
    Function Index() As ActionResult
        Using db As New ApplicationDbContext
            Dim allStyles = [Enum].GetValues(GetType(HomepageTab.TabStyles)).Cast(Of HomepageTab.TabStyles)().ToArray
            Return View(db.GetUserViews(User.Identity.GetUserId(), allStyles).OrderBy(Function(v) v.TabIndex).ToList)
        End Using
    End Function

End Class
