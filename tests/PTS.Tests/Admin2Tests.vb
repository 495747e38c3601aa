Imports System.Data.Entity
Imports System.Web.Mvc
Imports PTS.Controllers

''' <summary>
''' Wards, ward groups, bags, dispensaries and homepage tabs, through their controllers on the test database.
''' </summary>
<Collection("Database")>
Public Class Admin2Tests

    ''' <summary>
    ''' Signs the user in through the fixture before preparing the controller, so the controller's
    ''' permission checks see that user. The default is the fixture's administrator. Tests pass a
    ''' template id such as "TEMPLATE3" to act as staff instead. It is Friend and Shared, so
    ''' BookingInTests builds its controllers through it as well.
    ''' </summary>
    Friend Shared Function Make(Of T As Controller)(controller As T, Optional userId As String = DatabaseFixture.AdminId) As T
        DatabaseFixture.SignIn(userId)
        Return DatabaseFixture.Prepare(controller)
    End Function

    ''' <summary>
    ''' Fails the test unless the action returned an HttpStatusCodeResult or a subtype of it, then
    ''' yields the numeric status, such as 403 for a refused action or 409 for a refused removal.
    ''' </summary>
    Friend Shared Function Code(result As ActionResult) As Integer
        Return Assert.IsAssignableFrom(Of HttpStatusCodeResult)(result).StatusCode
    End Function

    ''' <summary>
    ''' Fails unless the result is exactly a JsonResult, then reads the success member of its
    ''' anonymous payload late-bound.
    ''' </summary>
    Friend Shared Function Succeeded(result As ActionResult) As Boolean
        Return Assert.IsType(Of JsonResult)(result).Data.success
    End Function

    <Fact>
    Public Sub AWardIsCreatedWithItsLoginUserEditedAndDeleted()
        ' The partial view's model is the new ward. The last arguments name the template user
        ' "TEMPLATE3", whose claims the ward's own login user is checked to copy below.
        Dim ward As Ward = Assert.IsType(Of PartialViewResult)(Make(New WardsController).Create("1", "Ward T", True, "Ward#2026t", "TEMPLATE3", 1)).Model
        Using db As New ApplicationDbContext
            ' The ward's login user is found by the name built from the ward description, "Ward T"
            ' followed by " Ward staff template". Single fails the test if there is no such user
            ' or more than one.
            Dim user = db.Users.Include("Claims").Single(Function(u) u.Name = "Ward T Ward staff template")
            Assert.True(db.UserWards.Any(Function(w) w.WardID = ward.WardID And w.PTSUserId = user.Id And w.IsDefault))
            ' The copy is checked by claim count only, against the template user's claims loaded
            ' the same way.
            Assert.Equal(db.Users.Include("Claims").Single(Function(u) u.Id = "TEMPLATE3").Claims.Count, user.Claims.Count)
            Assert.True(db.WardDispensaries.Single(Function(d) d.WardID = ward.WardID).isAutomatedDefault)
        End Using
        Assert.True(Succeeded(Make(New WardsController).Edit(New Ward With {.WardID = ward.WardID, .Description = "Ward T2", .IsOpen = True})))
        ' Two drug ids are added as one comma-separated string, and the filter on "amox" must
        ' match exactly one of them.
        Make(New WardsController).AddDrugsToWard(ward.WardID, "1001,1002", True)
        Assert.Equal(1, DirectCast(Assert.IsType(Of PartialViewResult)(Make(New WardsController).FilterDrugsList(ward.WardID, "amox")).Model, List(Of WardDrug)).Count)
        Assert.True(Succeeded(Make(New WardsController).DeleteConfirmed(ward.WardID)))
        Using db As New ApplicationDbContext
            ' Both the id and the edited description are checked, so neither the original row nor
            ' a renamed copy may survive the delete.
            Assert.False(db.Wards.Any(Function(w) w.WardID = ward.WardID Or w.Description = "Ward T2"))
        End Using
    End Sub

    <Fact>
    Public Sub AWardGroupIsCreatedGivenACollectionTimeAndDeleted()
        Dim group As WardGroup = Assert.IsType(Of PartialViewResult)(Make(New WardGroupsController).Create("1,2", True)).Model
        ' The ids are sorted before comparing, since the order of the group's wards is not fixed
        ' by the query.
        Assert.Equal({1, 2}, group.Wards.Select(Function(w) w.WardID).OrderBy(Function(i) i))
        Make(New WardGroupsController).AddWardGroupTimeToWardGroup(group.WardGroupID, "14:00")
        Make(New WardGroupsController).RemoveWardFromWardGroup(group.WardGroupID, 2)
        Using db As New ApplicationDbContext
            ' The collection time is stored as the text it was given. Single also proves that
            ' exactly one time was added.
            Assert.Equal("14:00", db.GetWardGroup(group.WardGroupID).CollectionTimes.Single.CollectionTime)
            Assert.Equal(1, db.GetWardGroup(group.WardGroupID).Wards.Count)
        End Using
        Assert.True(Succeeded(Make(New WardGroupsController).DeleteConfirmed(group.WardGroupID)))
    End Sub

    <Fact>
    Public Sub BagsAreCreatedPerWardOrForSeveralWardsTypedSearchedAndDeleted()
        ' One bag is made per ward for each of the 2 requested, tagged with type 1. The second
        ' call makes one bag shared by both wards with no types. That gives 2 wards × 2 bags + 1 =
        ' 5 bags, which is the count checked below.
        Assert.True(Succeeded(Make(New BagsController).Create("1,2", 2, False, "1", "Bagtest")))
        Assert.True(Succeeded(Make(New BagsController).Create("1,2", 1, True, "", "Bagtest")))
        Using db As New ApplicationDbContext
            Dim bags = db.Bags.Include("Wards").Include("PrescriptionTypes").Where(Function(b) b.TypeDescription = "Bagtest").ToList
            Assert.Equal(5, bags.Count)
            ' Per-ward bags are named from the ward, the type description and the bag's number
            ' within that ward.
            Assert.Contains(bags, Function(b) b.Description = "Ward A - Bagtest Bag 2" And b.PrescriptionTypes.Single.PrescriptionTypeID = 1)
            Assert.Equal(2, bags.Single(Function(b) b.Description.StartsWith("Multiple Ward")).Wards.Count)
            ' All five are retyped to "Bagtest2". The search on lower-case "bagtest" still returns
            ' all five.
            Make(New BagsController).AddTypesToBags(bags.Select(Function(b) b.BagID).ToArray, "Bagtest2")
            Dim found As IEnumerable(Of KeyValuePair(Of Integer, String)) = Make(New BagsController).BagSearch("bagtest").Data
            Assert.Equal(5, found.Count)
            Assert.True(Succeeded(Make(New BagsController).DeleteConfirmed(bags(0).BagID)))
        End Using
        Using db As New ApplicationDbContext
            ' One of the five is deleted, leaving 4 that carry the new type. This shows the retype
            ' was saved before the delete.
            Assert.Equal(4, db.Bags.Count(Function(b) b.TypeDescription = "Bagtest2"))
        End Using
    End Sub

    <Fact>
    Public Sub ANewDispensaryIsRefusedWithoutALicenceKey()
        ' The count is read before and after, so a half-finished create that saved a row before
        ' failing would show up as a changed count.
        Dim before = New ApplicationDbContext().Dispensaries.Count
        Assert.Throws(Of InvalidCastException)(Sub() Make(New DispensariesController).Create())
        Assert.Equal(before, New ApplicationDbContext().Dispensaries.Count)
    End Sub

    <Fact>
    Public Sub AUsersOnlyDispensaryIsNotTakenAwayButAWardIs()
        ' Single fails unless the administrator belongs to exactly one dispensary. Removing that
        ' one link must be refused with 409, and the link must still exist afterwards.
        Dim only = New ApplicationDbContext().UserDispensaries.Single(Function(d) d.PTSUserId = DatabaseFixture.AdminId)
        Assert.Equal(409, Code(Make(New DispensariesController).RemoveUserFromDispensary(1, only.UserDispensaryID)))
        ' The ward is created with its optional arguments left at their defaults. Unlike the
        ' user's dispensary, its link to dispensary 1 may be removed.
        Dim ward As Ward = Assert.IsType(Of PartialViewResult)(Make(New WardsController).Create("1", "Ward U")).Model
        Make(New DispensariesController).RemoveWardFromDispensary(1, ward.WardID)
        Using db As New ApplicationDbContext
            Assert.True(db.UserDispensaries.Any(Function(d) d.UserDispensaryID = only.UserDispensaryID))
            Assert.False(db.WardDispensaries.Any(Function(d) d.WardID = ward.WardID))
        End Using
    End Sub

    <Fact>
    Public Sub ATabAllocatedToARoleReachesTheRolesUsersHomePagesAndIsDeletedOnceFree()
        ' The created user is the one whose home page is checked below for the tab allocated to
        ' "TEMPLATE3".
        Dim user As PTSUser = Assert.IsType(Of PartialViewResult)(Make(New UsersController).Create(3, "1", "1", "Tabs#2026t")).Model
        Dim tabId As Integer = Assert.IsType(Of JsonResult)(Make(New HomepageTabsController).AddHomepageTab("")).Data.homepageTabId
        ' The returned model lists each allocated role, keyed by its id and a flag joined with a
        ' colon.
        Dim roles As List(Of KeyValuePair(Of String, String)) = Assert.IsType(Of PartialViewResult)(Make(New HomepageTabsController).AllocateUsersToTab({"TEMPLATE3"}, tabId, True, False)).Model
        Assert.Equal("TEMPLATE3:False", roles.Single.Key)
        Dim home As List(Of UserView) = Assert.IsType(Of ViewResult)(Make(New HomeController, user.Id).Index()).Model
        Assert.Contains(home, Function(v) v.HomepageTabID = tabId)
        ' A tab still allocated to a role cannot be removed (403). Once the allocation is gone,
        ' removal returns 200 and the row is deleted.
        Assert.Equal(403, Code(Make(New HomepageTabsController).RemoveHomepageTab("", tabId)))
        Make(New HomepageTabsController).RemoveUserFromTab("TEMPLATE3", tabId, True)
        Assert.Equal(200, Code(Make(New HomepageTabsController).RemoveHomepageTab("", tabId)))
        Assert.False(New ApplicationDbContext().HomepageTabs.Any(Function(t) t.HomepageTabID = tabId))
    End Sub

    <Fact>
    Public Sub AdministrationNeedsTheAdminClaims()
        ' "TEMPLATE3" lacks the administration claims, so each action is refused with 403. The
        ' exception is bag creation, which reports its refusal as success false in JSON rather
        ' than as a status code.
        Const staff = "TEMPLATE3"
        Assert.Equal(403, Code(Make(New WardsController, staff).Create("1")))
        Assert.Equal(403, Code(Make(New WardGroupsController, staff).Create("1", False)))
        Assert.False(Succeeded(Make(New BagsController, staff).Create("1", 1, False, "")))
        Assert.Equal(403, Code(Make(New DispensariesController, staff).Create()))
        Assert.Equal(403, Code(Make(New HomepageTabsController, staff).AddHomepageTab("")))
        Assert.Equal(403, Code(Make(New UsersController, staff).Create(3, "1", "1", "x")))
        Assert.Equal(403, Code(Make(New UsersController, staff).ResetPermissions({DatabaseFixture.AdminId}, 3)))
        Assert.Equal(403, Code(Make(New UsersController, staff).RegisterUsers({})))
    End Sub

End Class
