Imports System.Web.Mvc

<Collection("Database")>
Public Class AccountTests

    Private Function Login(password As String) As ActionResult
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
        Dim controller = DatabaseFixture.Prepare(New AccountController())
        Return controller.Login(New LoginViewModel With {.UserName = "admin", .Password = password}, "/").Result
    End Function

    <Fact>
    Public Sub LoginWithTheRightPasswordSignsInAndGoesHome()
        Dim result = Assert.IsType(Of RedirectResult)(Login("Admin#2026"))
        Assert.Equal("/", result.Url)
    End Sub

    <Fact>
    Public Sub LoginWithAWrongPasswordIsRefusedWithAMessage()
        Dim result = Assert.IsType(Of ViewResult)(Login("wrong"))
        Assert.False(result.ViewData.ModelState.IsValid)
    End Sub

End Class
