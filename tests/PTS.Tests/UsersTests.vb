Imports System.Data.Entity
Imports System.Web.Mvc
Imports PTS.Controllers
Imports Microsoft.AspNet.Identity.EntityFramework

''' <summary>
''' Users, their registrations, passwords, dispensaries, wards, Windows logons and homepage tabs, through UsersController.
''' </summary>
<Collection("Database")>
Public Class UsersTests

    ''' <summary>
    ''' Each call builds a new controller through Admin2Tests.Make, acting as the admin by default.
    ''' Passing another id runs the action as that user, as the password test does to act as a
    ''' non-admin.
    ''' </summary>
    Private Shared Function Users(Optional userId As String = DatabaseFixture.AdminId) As UsersController
        Return Admin2Tests.Make(New UsersController, userId)
    End Function

    ''' <summary>
    ''' Each call makes a distinct new user from the given template. The default password matters
    ''' later: the reset test expects it to be refused as a reused password.
    ''' </summary>
    Private Shared Function NewUser(template As Integer, Optional password As String = "User#2026u") As PTSUser
        Return Assert.IsType(Of PartialViewResult)(Users().Create(template, "1", "1", password)).Model
    End Function

    ''' <summary>
    ''' Claims are flattened to "type=value" strings and sorted. Two users therefore compare equal
    ''' when they hold the same claims, whatever order they were stored in.
    ''' </summary>
    Private Shared Function Claims(userId As String) As List(Of String)
        Return New ApplicationDbContext().Users.Include("Claims").Single(Function(u) u.Id = userId).Claims.Select(Function(c) c.ClaimType & "=" & c.ClaimValue).OrderBy(Function(c) c).ToList
    End Function

    ''' <summary>
    ''' These are the user's homepage tab ids, sorted, so they can be compared without regard to
    ''' order.
    ''' </summary>
    Private Shared Function Views(userId As String) As List(Of Integer)
        Return New ApplicationDbContext().UserViews.Where(Function(v) v.PTSUserID = userId).Select(Function(v) v.HomepageTabID).OrderBy(Function(i) i).ToList
    End Function

    <Fact>
    Public Sub AUserIsCreatedFromATemplateFoundDuplicatedAndDeleted()
        Dim user = NewUser(2)
        ' A template's claims and views must be copied exactly. The one dispensary given to the
        ' user must be flagged as the default.
        Assert.Equal(Claims("TEMPLATE2"), Claims(user.Id))
        Assert.Equal(Views("TEMPLATE2"), Views(user.Id))
        Assert.True(New ApplicationDbContext().UserDispensaries.Single(Function(d) d.PTSUserId = user.Id).isDefault)
        ' UsersSearch returns JSON whose data pairs a user id with text. Single also asserts that
        ' exactly one user matches the name.
        Dim found As IEnumerable(Of KeyValuePair(Of String, String)) = Users().UsersSearch(user.Name).Data
        Assert.Equal(user.Id, found.Single.Key)
        Dim copy As PTSUser = Assert.IsType(Of PartialViewResult)(Users().DuplicateUser(user.Id)).Model
        Assert.Equal("Duplicate of " & user.Name, copy.Name)
        Assert.Equal(Claims(user.Id), Claims(copy.Id))
        Assert.True(Admin2Tests.Succeeded(Users().DeleteConfirm(copy.Id)))
        Assert.False(New ApplicationDbContext().Users.Any(Function(u) u.Id = copy.Id))
    End Sub

    <Fact>
    Public Sub EditingAUserBackFillsMissingClaimsAndSavesTheForm()
        Dim user = NewUser(3)
        Using db As New ApplicationDbContext
            ' The three claims are deleted straight from the table. Opening the editor must then
            ' restore each of them with its default value.
            db.Database.ExecuteSqlCommand("DELETE FROM AspNetUserClaims WHERE UserId = @p0 AND ClaimType IN ('BAGS', 'COLLECT', 'CDDESTROYWARDSTOCK')", user.Id)
        End Using
        Assert.IsType(Of PartialViewResult)(Users().Edit(user.Id))
        Assert.Contains("BAGS=NONE", Claims(user.Id))
        Assert.Contains("COLLECT=True", Claims(user.Id))
        Assert.Contains("CDDESTROYWARDSTOCK=NONE", Claims(user.Id))
        ' AsNoTracking gives a detached copy, like a posted form. The name and claim changes reach
        ' the database only through Edit(posted).
        Dim posted = New ApplicationDbContext().Users.AsNoTracking.Include("Claims").Single(Function(u) u.Id = user.Id)
        posted.Name = "Edited user"
        posted.Claims.Single(Function(c) c.ClaimType = "BAGS").ClaimValue = "ADMIN"
        Assert.True(Admin2Tests.Succeeded(Users().Edit(posted)))
        Assert.Equal("Edited user", New ApplicationDbContext().Users.Single(Function(u) u.Id = user.Id).Name)
        Assert.Contains("BAGS=ADMIN", Claims(user.Id))
    End Sub

    <Fact>
    Public Sub RegistrationsWhoseMailCannotBeSentAreConfirmedButNotDeniedOrMerged()
        Dim file = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "merger" & vbTab & "S-1-5-21-9-9-9-1002" & vbLf)
        Environment.SetEnvironmentVariable("AD_DIRECTORY_FILE", file)
        ' The current EMAILPORT is kept so the Finally block can put it back, and the change does
        ' not outlast this test.
        Dim confirm = NewUser(3), deny = NewUser(3), merge = NewUser(3), port = New ApplicationDbContext().GetAppSetting("EMAILPORT")
        Using db As New ApplicationDbContext
            ' Setting a lockout end far ahead plus an e-mail address makes these three pending
            ' registrations. An EMAILPORT of 1 is what stops mail from being sent.
            db.Database.ExecuteSqlCommand("UPDATE AspNetUsers SET LockoutEndDateUtc = '2120-01-01', Email = 'reg@ward.example' WHERE Id IN (@p0, @p1, @p2)", confirm.Id, deny.Id, merge.Id)
            db.Database.ExecuteSqlCommand("UPDATE AppSettings SET Value = '1' WHERE AppSettingID = 'EMAILPORT'")
        End Using
        ' The merge user already holds the SID before registration. GetUserRegistration therefore
        ' offers that user two options, as asserted on offered(1).
        Users().AddLoginToUser("S-1-5-21-9-9-9-1002", merge.Id)
        Dim offered As List(Of RegistrationConfirmationViewModel) = Assert.IsType(Of PartialViewResult)(Users().GetUserRegistration(confirm.Id & "," & merge.Id)).Model
        Assert.Equal(2, offered(1).RegistrationOptions.Count)
        Try
            ' One post asks to confirm one user, delete another and move the SID from merge to
            ' confirm. The result must not count as success. The checks below show that only the
            ' confirmation took effect: the lockout is cleared, the denied user still exists and
            ' the SID stays with merge.
            Dim result = Users().RegisterUsers({
                New RegistrationConfirmationViewModel With {.RegistrationConfirmationViewModelId = confirm.Id, .RegistrationType = RegistrationConfirmationViewModel.RegistrationTypes.ConfirmUser},
                New RegistrationConfirmationViewModel With {.RegistrationConfirmationViewModelId = deny.Id, .RegistrationType = RegistrationConfirmationViewModel.RegistrationTypes.DeleteUser},
                New RegistrationConfirmationViewModel With {.RegistrationConfirmationViewModelId = merge.Id, .WindowsLogon = "S-1-5-21-9-9-9-1002", .AssociatedUserId = confirm.Id,
                    .RegistrationType = RegistrationConfirmationViewModel.RegistrationTypes.AllocateLogonToExistingUser}})
            Assert.False(Admin2Tests.Succeeded(result))
        Finally
            ' EMAILPORT is restored even if RegisterUsers throws.
            Using db As New ApplicationDbContext
                db.Database.ExecuteSqlCommand("UPDATE AppSettings SET Value = @p0 WHERE AppSettingID = 'EMAILPORT'", port)
            End Using
        End Try
        Using db As New ApplicationDbContext
            Assert.Null(db.Users.Single(Function(u) u.Id = confirm.Id).LockoutEndDateUtc)
            Assert.True(db.Users.Any(Function(u) u.Id = deny.Id))
            Assert.Equal(merge.Id, db.Users.Include("Logins").Single(Function(u) u.Logins.Any(Function(l) l.ProviderKey = "S-1-5-21-9-9-9-1002")).Id)
        End Using
    End Sub

    <Fact>
    Public Sub PasswordsAreResetByAnAdministratorNotReusedAndNotByOthers()
        Dim user = NewUser(3)
        Assert.True(Admin2Tests.Succeeded(Users().PasswordReset(user.Id, "Next#2026n")))
        ' Create already stored one password, so the reset makes two history rows. The next two
        ' calls show that reusing the creation password is refused, and that a non-admin cannot
        ' reset the admin's password.
        Assert.Equal(2, New ApplicationDbContext().PTSUserPasswords.Count(Function(p) p.PTSUserID = user.Id))
        Assert.False(Admin2Tests.Succeeded(Users().PasswordReset(user.Id, "User#2026u")))
        Assert.False(Admin2Tests.Succeeded(Users(user.Id).PasswordReset(DatabaseFixture.AdminId, "Mine#2026m")))
        ' checkUser proves that the reset password is the one that now signs in.
        Assert.True(PTSShared.checkUser(user.UserName, "Next#2026n"))
    End Sub

    <Fact>
    Public Sub AWindowsLogonIsFoundInTheDirectoryGivenOnceAndTakenAway()
        Dim file = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "tester" & vbTab & "S-1-5-21-7-7-7-1001" & vbTab & "Tess Tester" & vbTab & "tess@ward.example" & vbTab & "PTS" & vbLf)
        Environment.SetEnvironmentVariable("AD_DIRECTORY_FILE", file)
        Dim user = NewUser(3)
        ' The domain-qualified logon is looked up in the file named by AD_DIRECTORY_FILE. The JSON
        ' data is read late-bound through .sid and .success.
        Dim sid As String = Users().GetSid("DEMO\tester").Data.sid
        Assert.Equal("S-1-5-21-7-7-7-1001", sid)
        Users().AddLoginToUser(sid, user.Id)
        ' Once the SID belongs to a user, looking up the same logon fails, as does a logon missing
        ' from the file.
        Assert.False(Users().GetSid("tester").Data.success)
        Assert.False(Users().GetSid("nobody").Data.success)
        ' The model is the user's remaining logins. The one just added was the user's only logon,
        ' so the list must be empty.
        Dim logins As ICollection(Of IdentityUserLogin) = Assert.IsType(Of PartialViewResult)(Users().RemoveLoginFromUser(sid, user.Id)).Model
        Assert.Empty(logins)
    End Sub

    <Fact>
    Public Sub AUsersWardsAndDispensariesKeepOneDefault()
        Dim user = NewUser(3)
        Users().AddWardsToUser(user.Id, "2", 2)
        Users().AddDispensaryToUser(user.Id, 1, True, True)
        Users().DefaultWardForUser(1, user.Id)
        Users().RemoveWardFromUser(2, user.Id)
        Using db As New ApplicationDbContext
            ' Ward 1 must be the user's only ward and be flagged default, so removing ward 2
            ' leaves no second row. The single dispensary must remain the default.
            Assert.Equal({"1True"}, db.UserWards.Where(Function(w) w.PTSUserId = user.Id).ToList.Select(Function(w) w.WardID & "" & w.IsDefault))
            Assert.True(db.UserDispensaries.Single(Function(d) d.PTSUserId = user.Id).isDefault)
        End Using
    End Sub

    <Fact>
    Public Sub AHomepageTabIsEditedWithFiltersAndSortsAndAUsersTabsAreArrangedAndReset()
        Dim user = NewUser(3)
        ' The JSON reply's homepageTabId is the new tab's key. The JSON is read late-bound, like
        ' the others.
        Dim tabId As Integer = Assert.IsType(Of JsonResult)(Admin2Tests.Make(New HomepageTabsController).AddHomepageTab("")).Data.homepageTabId
        Assert.IsType(Of PartialViewResult)(Users().ShowHomepageTabEditor(user.Id, tabId))
        ' This detached copy of the stored tab, with its filters, becomes the posted form for
        ' EditHomepageTab.
        Dim tab = New ApplicationDbContext().HomepageTabs.AsNoTracking.Include("HomepageTabFilters").Single(Function(t) t.HomepageTabID = tabId)
        Dim dated As HomepageTabFilter = Assert.IsType(Of PartialViewResult)(Users().AddHomepageTabFilter(tabId, 2, "Requested", ReportType.Prescription)).Model
        ' A filter on the Requested date gets a default range of placeholders, running from 30
        ' days back to today.
        Assert.Equal("{TODAY:-30},{TODAY:0}", dated.Values)
        tab.HomepageTabFilters.Add(dated)
        tab.HomepageTabSorts = New List(Of HomepageTabSort) From {Assert.IsType(Of PartialViewResult)(Users().AddHomepageTabSort(tabId, "PrescriptionId")).Model}
        Assert.IsType(Of PartialViewResult)(Users().EditHomepageTab(tab))
        Using db As New ApplicationDbContext
            ' Ordering by FilterGroup must put the DispensaryId filter, which the new tab already
            ' had, before the added Requested filter.
            Assert.Equal({"DispensaryId", "Requested"}, db.HomepageTabFilters.Where(Function(f) f.HomepageTabID = tabId).OrderBy(Function(f) f.FilterGroup).Select(Function(f) f.FieldToFilter))
            Assert.Equal("PrescriptionId", db.HomepageTabSorts.Single(Function(s) s.HomepageTabID = tabId).FieldToSort)
        End Using
        Users().AddUserViewToUser(user.Id, tabId)
        Dim added = New ApplicationDbContext().UserViews.Single(Function(v) v.PTSUserID = user.Id And v.HomepageTabID = tabId)
        Users().MakeUserViewDefault(user.Id, added.UserViewID)
        Users().MakeUserViewDefault(user.Id, added.UserViewID) ' the default made the default again stays so
        ' The posted list carries only a TabIndex. The value 7 is read back through the home page,
        ' together with the default flag.
        Users().ReOrderUserViews(New List(Of UserView) From {New UserView With {.UserViewID = added.UserViewID, .TabIndex = 7}}, user.Id)
        Dim home As List(Of UserView) = Assert.IsType(Of ViewResult)(Admin2Tests.Make(New HomeController, user.Id).Index()).Model
        Assert.True(home.Single(Function(v) v.HomepageTabID = tabId).IsDefault)
        Assert.Equal(7, home.Single(Function(v) v.HomepageTabID = tabId).TabIndex)
        ' Tabs are reset from template 3 and permissions from template 2, which shows that each
        ' reset changes only its own part.
        Users().ResetHomepageTabs({user.Id}, 3)
        Users().ResetPermissions({user.Id}, 2)
        Assert.Equal(Views("TEMPLATE3"), Views(user.Id))
        Assert.Equal(Claims("TEMPLATE2"), Claims(user.Id))
    End Sub

    <Fact>
    Public Sub TheTabEditorsSortChooserOffersTheSortFields()
        Dim tabId As Integer = Assert.IsType(Of JsonResult)(Admin2Tests.Make(New HomepageTabsController).AddHomepageTab("")).Data.homepageTabId
        Dim c = Users()
        Dim editor = DatabaseFixture.Render(c, c.ShowHomepageTabEditor(DatabaseFixture.AdminId, tabId))
        ' The rendered editor links to GetTabFilterChooser with a query string. That string is
        ' HTML-decoded and parsed, so the action is called with the same filterType and reportType
        ' the page would send. reportType falls back to None when it is absent.
        Dim asked = Web.HttpUtility.ParseQueryString(Web.HttpUtility.HtmlDecode(Text.RegularExpressions.Regex.Match(editor, "GetTabFilterChooser\?([^""]*)").Groups(1).Value))
        Dim chooser = Users().GetTabFilterChooser([Enum].Parse(GetType(UsersController.filterListType), asked("filterType")), [Enum].Parse(GetType(ReportType), If(asked("reportType"), "None")))
        Assert.NotEmpty(DirectCast(chooser.Model, List(Of KeyValuePair(Of String, String))))
    End Sub

    <Fact>
    Public Sub TheRegistrationNumberIsCheckedAtTheRightRegister()
        ' The redirect target depends on the user and on the form of the registration number. Only
        ' the start of each address is matched.
        Assert.StartsWith("https://www.pharmacyregulation.org/", Assert.IsType(Of RedirectResult)(Users().CheckProfRegNo(DatabaseFixture.AdminId, "GPhC 2000001")).Url)
        Assert.StartsWith("https://www.nmc.org.uk/", Assert.IsType(Of RedirectResult)(Users().CheckProfRegNo(NewUser(3).Id, "12A3456")).Url)
        ' An unknown user id gives a 404 instead of a redirect.
        Assert.Equal(404, Admin2Tests.Code(Users().CheckProfRegNo("nobody", "1")))
    End Sub

End Class
