Imports System.Net
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports PTS.Controllers
Imports PTSModels
Imports T = PTSModels.WardStockTransaction.TypeOfTransaction

''' <summary>
''' The controlled-drug register (WardStockController) without a licence key: the licensed actions refuse,
''' the rest keep the register.
''' </summary>
<Collection("Database")>
Public Class WardStockTests
    ''' <summary>
    ''' Admin is the fixture's signed-in account and Nurse is a second account that every test uses
    ''' as witness; Pwd is the password hashed into the nurse account and passed for both instigator
    ''' and witness in these tests.
    ''' </summary>
    Private Const Admin = DatabaseFixture.AdminId, Nurse = "WSNURSE", Pwd = "Admin#2026"

    ''' <summary>
    ''' xUnit builds a new instance per test, so this runs before each test; it signs in Admin and
    ''' creates the nurse only when absent, so repeated runs on the shared "Database" collection add
    ''' no duplicate user.
    ''' </summary>
    Public Sub New()
        DatabaseFixture.SignIn(Admin)
        Using db As New ApplicationDbContext
            If db.Users.Any(Function(x) x.Id = Nurse) Then Return
            Dim u As New PTSUser With {.Id = Nurse, .UserName = "wsnurse", .Name = "Ward Nurse", .JobRoleID = 3, .PasswordDate = Now, .TemplateUsedOnCreation = 3,
                .PasswordHash = New PasswordHasher().HashPassword(Pwd), .SecurityStamp = Guid.NewGuid.ToString}
            ' Copies each claim of the TEMPLATE1 user onto the nurse, but stores SELF as the
            ' CDBALANCE value; SelfWitnessNeedsTheSelfClaim depends on this to let the nurse
            ' witness their own balance while Admin cannot.
            For Each c In db.Users.Where(Function(x) x.Id = "TEMPLATE1").SelectMany(Function(x) x.Claims).ToList
                u.Claims.Add(New IdentityUserClaim With {.UserId = Nurse, .ClaimType = c.ClaimType, .ClaimValue = If(c.ClaimType = "CDBALANCE", "SELF", c.ClaimValue)})
            Next
            db.Users.Add(u)
            db.SaveChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Each test gets its own item on ward 1 (drug 1003 by default), so its transaction rows and
    ''' running totals start empty and don't mix with other tests; SaveChanges fills in the returned
    ''' item's generated ID.
    ''' </summary>
    Private Shared Function NewItem(Optional drugId As String = "1003") As WardStockItem
        Using db As New ApplicationDbContext
            Dim item = db.WardStockItems.Add(New WardStockItem With {.WardID = 1, .DrugID = drugId})
            db.SaveChanges()
            Return item
        End Using
    End Function

    ''' <summary>
    ''' Signs in as Admin again before preparing, so each controller acts as Admin whatever the
    ''' previous step left signed in.
    ''' </summary>
    Private Shared Function Controller() As WardStockController
        DatabaseFixture.SignIn(Admin)
        Return DatabaseFixture.Prepare(New WardStockController())
    End Function

    ''' <summary>
    ''' Admin instigates and Nurse witnesses by default; patient fills both PatientID and
    ''' PatientName, and stock is the signed change in doses (negative for administer or remove).
    ''' The first password is the instigator's and can be overridden, while the witness password is
    ''' always Pwd. Data is returned as Object so tests read success and message late-bound.
    ''' </summary>
    Private Shared Function Save(c As WardStockController, item As Integer, type As T, Optional stock As Decimal? = Nothing, Optional witness As String = Nurse,
                                 Optional requisition As String = Nothing, Optional patient As String = Nothing, Optional password As String = Pwd) As Object
        Return c.SaveTransaction(New WardStockTransaction With {.WardStockItemID = item, .TransactionType = type, .NoOfStockDoses = stock, .InstigatorID = Admin,
                                 .WitnessID = witness, .RequisitionNumber = requisition, .PatientID = patient, .PatientName = patient}, password, Pwd).Data
    End Function

    <Fact>
    Public Sub LicensedActionsAnswerAsTheirCodeSaysAndChangeNothing()
        ' The item count is taken before the calls so the check below can show that neither Create
        ' nor Delete changed the table.
        Dim item = NewItem(), c = Controller(), items = New ApplicationDbContext().WardStockItems.Count
        ' Both GET and POST forms of the licensed actions must answer 400 instead of doing any
        ' work.
        For Each r In {c.PrintStockList(1, False), c.Create(), c.Create(New WardStockItem With {.WardID = 1, .DrugID = "1001"}), c.Delete(item.WardStockItemID),
                       c.AddAllScheduleDrugs(1, Drug.ControlledDrugCategory.Schedule_2_CD, False), c.SetCanBeOrdered(item.WardStockItemID, False), c.CreateCDUser(1)}
            Assert.Equal(400, Assert.IsType(Of HttpStatusCodeResult)(r).StatusCode)
        Next
        ' The POST CreateCDUser answers differently, with a partial view carrying a model error
        ' under the LicenceError key.
        Dim view = Assert.IsType(Of PartialViewResult)(c.CreateCDUser(New CDCreateUserViewModel With {.WardID = 1}))
        Assert.Equal("Invalid Licence", view.ViewData.ModelState("LicenceError").Errors(0).ErrorMessage)
        Using db As New ApplicationDbContext
            ' SetCanBeOrdered(False) was refused, so the new item keeps CanBeOrdered = True.
            Assert.True(db.WardStockItems.Single(Function(w) w.WardStockItemID = item.WardStockItemID).CanBeOrdered)
            Assert.Equal(items, db.WardStockItems.Count)
        End Using
    End Sub

    <Fact>
    Public Sub WitnessedTransactionsKeepTheRunningTotals()
        Dim id = NewItem().WardStockItemID, c = Controller()
        ' Traced totals: receive 10 gives 10; the repeated REQ1 is refused and adds no row;
        ' administer -3 gives 7; remove -8 would reach -1 and is refused; the two failed balances
        ' add nothing; the last balance has no dose change and keeps 7.
        Assert.True(Save(c, id, T.ReceiveWardStock, 10, requisition:="REQ1").success)
        Assert.Equal("Requisition number REQ1 has already been received for this item.", Save(c, id, T.ReceiveWardStock, 5, requisition:="REQ1").message)
        Assert.True(Save(c, id, T.AdministerWardStock, -3, patient:="123456").success)
        Assert.Equal("Stock levels cannot be amended below zero.", Save(c, id, T.RemoveWardStock, -8).message)
        ' Only the instigator password is wrong here, and the message refers to the user, not the
        ' witness.
        Assert.Equal("User not authenticated.", Save(c, id, T.Balance, password:="wrong").message)
        Assert.Equal("User cannot witness themselves.", Save(c, id, T.Balance, witness:=Admin).message)
        Assert.True(Save(c, id, T.Balance).success)
        Using db As New ApplicationDbContext
            Dim rows = db.WardStockTransactions.Where(Function(t) t.WardStockItemID = id).OrderBy(Function(t) t.WardStockTransactionID).ToList
            ' Refused saves leave no rows, so exactly three rows remain, in ID order.
            Assert.Equal(New T() {T.ReceiveWardStock, T.AdministerWardStock, T.Balance}, rows.Select(Function(t) t.TransactionType).ToArray)
            Assert.Equal({10D, 7D, 7D}, rows.Select(Function(t) t.RunningTotal).ToArray)
            Assert.Equal("123456", rows(1).PatientID)
            ' The item's own stock figure follows the last running total.
            Assert.Equal(7D, db.WardStockItems.Single(Function(w) w.WardStockItemID = id).NoOfStockDoses)
        End Using
        Dim history = Assert.IsType(Of PartialViewResult)(c.ShowTransactionHistory(id))
        ' The paged history counts all three saved rows.
        Assert.Equal(3, DirectCast(history.Model, PagedList.IPagedList).TotalItemCount)
    End Sub

    <Fact>
    Public Sub SelfWitnessNeedsTheSelfClaim()
        Dim id = NewItem().WardStockItemID, c = Controller()
        ' Each call changes one argument from an otherwise valid set: no witness, an unknown drug
        ' code, then a wrong witness password.
        Assert.Equal("Unknown Witness.", c.checkUserAndWitness("1003", "CDBALANCE", Admin, Pwd, Nothing, Nothing).Data.message)
        Assert.Equal("Unknown Drug.", c.checkUserAndWitness("NODRUG", "CDBALANCE", Admin, Pwd, Nurse, Pwd).Data.message)
        Assert.Equal("Witness not authenticated.", c.checkUserAndWitness("1003", "CDBALANCE", Admin, Pwd, Nurse, "wrong").Data.message)
        ' The nurse's CDBALANCE claim is SELF, so only the nurse may self-witness a balance.
        Assert.True(c.CanSelfWitness(Nurse, T.Balance).Data)
        Assert.False(c.CanSelfWitness(Admin, T.Balance).Data)
        ' A self-witnessed save gives no witness and no witness password, and the stored row takes
        ' the instigator as its witness.
        Dim saved = c.SaveTransaction(New WardStockTransaction With {.WardStockItemID = id, .TransactionType = T.Balance, .InstigatorID = Nurse}, Pwd, Nothing).Data
        Assert.True(saved.success)
        Using db As New ApplicationDbContext
            Assert.Equal(Nurse, db.WardStockTransactions.Single(Function(t) t.WardStockItemID = id).WitnessID)
        End Using
    End Sub

    <Fact>
    Public Sub KeyHandoversAndCollectionNotesAreRecorded()
        Dim id = NewItem().WardStockItemID, c = Controller()
        ' A lambda so each call gets a fresh entry, not the object used by the failed attempt.
        Dim entry = Function() New CDKeyHandoverEntry With {.WardID = 2, .GiverID = Admin, .RecipientID = Nurse}
        Assert.False(c.CDKeyHandoverRegister(Admin, Pwd, Nurse, "wrong", entry()).Data.success)
        ' The failed handover recorded nothing, so ward 2 still reports Date.MinValue.
        Assert.Equal(Date.MinValue, c.LastKeyHandover(2).Model)
        ' Passing the item ID makes the handover balance-check that item too; the message joins
        ' the balance result ("1 / 1") and the handover result.
        Dim r = c.CDKeyHandoverRegister(Admin, Pwd, Nurse, Pwd, entry(), {id}).Data
        Assert.Equal("1 / 1 Drugs successfully balance checked., Key Handover recorded successfully.", r.message)
        Assert.NotEqual(Date.MinValue, c.LastKeyHandover(2).Model)
        Dim balance As Long
        Using db As New ApplicationDbContext
            ' The handover's balance check is the item's only transaction, so Single finds it.
            balance = db.WardStockTransactions.Single(Function(t) t.WardStockItemID = id).WardStockTransactionID
        End Using
        ' The note is stored HTML-encoded, with the line feed turned into <br/>, as the check
        ' below shows.
        Assert.True(c.SaveCollection(balance, "Taken by <porter>" & vbLf & "at noon").Data.success)
        Assert.Equal("Unknown Transaction.", c.SaveCollection(-1, "x").Data.message)
        Using db As New ApplicationDbContext
            Assert.Equal("Taken by &lt;porter&gt;<br/>at noon", db.WardStockTransactions.Find(balance).ReasonNotes)
        End Using
    End Sub

    <Fact>
    Public Sub DialogsAndLookupsWorkWithoutALicence()
        Dim id = NewItem().WardStockItemID, c = Controller()
        Dim administer = Assert.IsType(Of PartialViewResult)(c.ShowAdministerDialog(id))
        Assert.Equal(T.AdministerWardStock, DirectCast(administer.Model, WardStockTransaction).TransactionType)
        ' The patient list for the dialog holds two entries from the seeded data.
        Assert.Equal(2, administer.ViewData("patientList").Count)
        Assert.Equal(T.Balance, DirectCast(c.ShowBalanceDialog(id).Model, WardStockTransaction).TransactionType)
        Assert.Equal("Administrator", c.UserSearch("admin", "CDBALANCE", {"BOTH"}).Data(0).Value)
        Assert.NotEmpty(c.SupplierSearch("med").Data)
        ' Drugs matching "o" for ward 1; keys are sorted because the result order is not part of
        ' the check, and 1003 is not expected.
        Dim toAdd = DirectCast(c.AddWardStockDrugsSearch("o", 1).Data, IEnumerable(Of KeyValuePair(Of String, String)))
        Assert.Equal({"1001", "1002"}, toAdd.Select(Function(p) p.Key).OrderBy(Function(k) k).ToArray)
    End Sub

    <Fact>
    Public Sub ATabListsTheTransactionsItsFiltersChoose()
        Dim id = NewItem().WardStockItemID, c = Controller()
        Assert.True(Save(c, id, T.ReceiveWardStock, 4, requisition:="TAB1").success)
        Assert.True(Save(c, id, T.AdministerWardStock, -1, patient:="654321").success)
        Dim view As UserView
        Using db As New ApplicationDbContext
            ' One filter group keeps only rows whose TransactionType equals the integer value of
            ' ReceiveWardStock; the UserView ties the tab to Admin.
            Dim tab = db.HomepageTabs.Add(New HomepageTab With {.Description = "CD receipts", .TabStyle = HomepageTab.TabStyles.TempCDReport, .HomepageTabFilters = New List(Of HomepageTabFilter) From {
                New HomepageTabFilter With {.TableToFilter = "WardStockTransactions", .FieldToFilter = "TransactionType", .Values = CInt(T.ReceiveWardStock).ToString, .FilterGroup = 1}}})
            view = db.UserViews.Add(New UserView With {.PTSUserID = Admin, .HomepageTab = tab})
            db.SaveChanges()
        End Using
        ' Rows from other tests may match too, hence Contains and All rather than an exact list.
        Dim rows = DirectCast(Assert.IsType(Of PartialViewResult)(c.LoadTransactions(view.UserViewID)).Model, List(Of TransactionSearchResult))
        Assert.Contains(rows, Function(r) r.RequisitionNumber = "TAB1" AndAlso r.NoOfDoses = 4 AndAlso r.WardDescription = "Ward A" AndAlso r.InstigatorName = "Administrator")
        Assert.All(rows, Sub(r) Assert.Equal(T.ReceiveWardStock, r.Type))
        Using db As New ApplicationDbContext
            ' The count query must agree with the list, and the view is then removed so it does
            ' not remain for later runs.
            Assert.Equal(rows.Count, db.GetPrescriptionCountForUserView(view.UserViewID, Admin))
            db.UserViews.Remove(db.UserViews.Find(view.UserViewID))
            db.SaveChanges()
        End Using
    End Sub

End Class
