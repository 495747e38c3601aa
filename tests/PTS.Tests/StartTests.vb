Imports System.Web
Imports System.Web.Mvc
Imports System.Web.Routing

''' <summary>
''' The start pieces the jobs rest on: routes, filters and the home page.
''' </summary>
<Collection("Database")>
Public Class StartTests

    ''' <summary>
    ''' The routes go into a new collection instead of RouteTable.Routes, which the fixture has
    ''' already filled. The defaults mean a bare site root resolves to Home/Index.
    ''' </summary>
    <Fact>
    Public Sub TheSiteRootIsTheHomePageAndUrlsNameControllerAndAction()
        Dim routes As New RouteCollection
        RouteConfig.RegisterRoutes(routes)
        Dim route = DirectCast(routes("Default"), Route)
        Assert.Equal("{controller}/{action}", route.Url)
        Assert.Equal("Home", route.Defaults("controller"))
        Assert.Equal("Index", route.Defaults("action"))
    End Sub

    <Fact>
    Public Sub ErrorsAreHandledByTheGlobalFilter()
        Dim filters As New GlobalFilterCollection
        FilterConfig.RegisterGlobalFilters(filters)
        ' This only checks that some registered filter is a HandleErrorAttribute. The order of the
        ' filters and the other filters are not asserted.
        Assert.Contains(filters, Function(f) TypeOf f.Instance Is HandleErrorAttribute)
    End Sub

    <Fact>
    Public Sub SignedOutRequestsAreRefusedUnlessTheActionAllowsAnonymous()
        Dim filters As New GlobalFilterCollection
        FilterConfig.RegisterGlobalFilters(filters)
        ' SignIn is called here only to create HttpContext.Current. The next line replaces its
        ' user with an empty-named GenericIdentity, which is unauthenticated, so the request
        ' counts as signed out.
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
        HttpContext.Current.User = New System.Security.Principal.GenericPrincipal(New System.Security.Principal.GenericIdentity(""), {})
        ' This builds an AuthorizationContext for the named action and passes it through each
        ' global authorization filter in turn. A filter refuses by setting Result to
        ' HttpUnauthorizedResult, so refusal is read from that type alone.
        Dim refused = Function(controllerType As Type, action As String)
                          Dim context As New ControllerContext(New HttpContextWrapper(HttpContext.Current), New RouteData(), Activator.CreateInstance(controllerType))
                          Dim authorization As New AuthorizationContext(context, New ReflectedControllerDescriptor(controllerType).FindAction(context, action))
                          For Each filter In filters.Select(Function(f) f.Instance).OfType(Of IAuthorizationFilter)()
                              filter.OnAuthorization(authorization)
                          Next
                          Return TypeOf authorization.Result Is HttpUnauthorizedResult
                      End Function
        Assert.True(refused(GetType(HomeController), "LoadPrescription"))
        Assert.True(refused(GetType(AccountController), "DeleteADUser"))
        ' Login must pass with no one signed in, so no filter may set a result for it.
        Assert.False(refused(GetType(AccountController), "Login"))
    End Sub

    <Fact>
    Public Sub HomePageListsTheSignedInUsersTabs()
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
        Dim result = Assert.IsType(Of ViewResult)(DatabaseFixture.Prepare(New HomeController()).Index())
        Dim tabs = Assert.IsType(Of List(Of UserView))(result.Model)
        ' The descriptions are compared in sequence, so the seeded admin's tab order is part of
        ' the expectation.
        Assert.Equal({"Prescriptions", "Activities", "Report centre"}, tabs.Select(Function(t) t.HomepageTab.Description))
    End Sub

End Class
