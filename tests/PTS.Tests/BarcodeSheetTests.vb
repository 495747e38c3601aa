Imports System.Web.Mvc
Imports PTS.Controllers

<Collection("Database")>
Public Class BarcodeSheetTests

    ''' <summary>
    ''' Each call signs in again and returns a fresh controller, so no controller state carries from
    ''' one call to the next.
    ''' </summary>
    Private Shared Function Sheets(Optional userId As String = DatabaseFixture.AdminId) As BarcodeSheetController
        DatabaseFixture.SignIn(userId)
        Return DatabaseFixture.Prepare(New BarcodeSheetController())
    End Function

    ''' <summary>
    ''' Reads through its own short-lived context, so each call sees what the controller has saved.
    ''' After the sheet is deleted it returns Nothing, as checked further down.
    ''' </summary>
    Private Shared Function Sheet(id As Integer) As BarcodeSheet
        Using db As New ApplicationDbContext
            Return db.GetBarcodeSheet(id)
        End Using
    End Function

    ''' <summary>
    ''' Uses DirectCast rather than an assertion, so a result that is not a JsonResult surfaces as
    ''' an InvalidCastException.
    ''' </summary>
    Private Shared Function Ok(r As ActionResult) As Boolean
        Return DirectCast(r, JsonResult).Data.success
    End Function

    <Fact>
    Public Sub ASheetIsMadeOfPagesTitlesAndBarcodesEditedAndDeleted()
        Dim id As Integer = DirectCast(Sheets().Create(), JsonResult).Data.id
        Dim s = Sheet(id)
        ' The generated description begins with the localized "new" and "barcode sheet" display
        ' texts, joined by a space.
        Assert.StartsWith(PTS.My.Resources.DisplayResources._New & " " & PTS.My.Resources.DisplayResources.BarcodeSheet, s.Description)
        ' The search is given the lower-cased description and must still find the sheet under its
        ' id.
        Assert.Contains(New KeyValuePair(Of Integer, String)(id, s.Description), DirectCast(Sheets().BarcodeSheetsSearch(s.Description.ToLower()).Data, IEnumerable(Of KeyValuePair(Of Integer, String))))
        ' A new sheet already has one page, so after adding one there are two: the first gets the
        ' title and the second gets the barcode.
        Assert.True(Ok(Sheets().AddPageToSheet(id)))
        Dim first = Sheet(id).Pages(0).BarcodePageID, second = Sheet(id).Pages(1).BarcodePageID
        Assert.Equal(id, DirectCast(Sheets().GetTitleChooser(id, BarcodePageElementTypes.Title).Model, BarcodeSheet).BarcodeSheetID)
        Assert.True(Ok(Sheets().AddTitle(id, first, "Ward barcodes", BarcodePageElementTypes.Title)))
        Dim users = DirectCast(Sheets().GetBarcodesChooser(BarcodeListTypes.Users, id).Model, IEnumerable(Of KeyValuePair(Of String, String)))
        Assert.Contains(New KeyValuePair(Of String, String)("admin", "Administrator"), users)
        Assert.True(Ok(Sheets().AddBarcodesToPage(id, second, "admin", "Administrator", BarcodePageElementTypes.Normal)))
        Dim edit = Assert.IsType(Of ViewResult)(Sheets().Edit(id))
        s = DirectCast(edit.Model, BarcodeSheet)
        ' The labels are flattened in page order, so the title from the first page comes before
        ' the barcode from the second.
        Assert.Equal({"Ward barcodes", "Administrator"}, s.Pages.SelectMany(Function(p) p.PageElements).Select(Function(e) e.BarcodeLabel))
        ' The edit form posts the sheet with its pages and elements.
        s.Description = "Ward A sheet"
        s.Pages(1).PageElements(0).X = 300
        ' The back-references from pages and elements are cleared, so the posted graph holds only
        ' each object's own values and child lists, like a bound form.
        For Each p In s.Pages
            p.BarcodeSheet = Nothing
            For Each e In p.PageElements
                e.BarcodePage = Nothing
            Next
        Next
        Assert.IsType(Of ViewResult)(Sheets().Edit(s))
        Assert.Equal("Ward A sheet", Sheet(id).Description)
        Assert.Equal(300, Sheet(id).Pages(1).PageElements(0).X)
        Assert.True(Ok(Sheets().DeleteBarcode(s.Pages(1).PageElements(0).BarcodePageElementID)))
        Assert.True(Ok(Sheets().DeletePage(first)))
        ' After the second page's only barcode and the whole first page are deleted, the one
        ' remaining page is the former second page, now empty.
        Assert.Empty(Sheet(id).Pages.Single().PageElements)
        Assert.True(Ok(Sheets().DeleteConfirmed(id)))
        Assert.Null(Sheet(id))
        ' Editing a deleted id gives HttpNotFound. Editing with no id at all gives a plain status
        ' code result instead, as the next test shows.
        Assert.IsType(Of HttpNotFoundResult)(Sheets().Edit(id))
    End Sub

    <Fact>
    Public Sub BarcodesAreLaidOutThreeToARowAndQrContentGetsItsCommasBack()
        Dim id As Integer = DirectCast(Sheets().Create(), JsonResult).Data.id
        Dim page = Sheet(id).Pages(0).BarcodePageID
        ' The ids are passed comma-separated, one per barcode, with labels matched by position.
        Assert.True(Ok(Sheets().AddBarcodesToPage(id, page, "1,2,3,4", "A,B,C,D", BarcodePageElementTypes.Normal)))
        ' A comma inside one barcode's content is sent as "~" so that it does not split the
        ' content, and is stored with the comma restored.
        Assert.True(Ok(Sheets().AddBarcodesToPage(id, page, "WARD~1", "Ward 1", BarcodePageElementTypes.QR)))
        Dim e = Sheet(id).Pages(0).PageElements.OrderBy(Function(x) x.BarcodePageElementID).ToList()
        ' Normal barcodes step 220 across and wrap after three, moving down 120. That places the
        ' four at (0,20), (220,20), (440,20) and (0,140). The QR element starts again at (0,20)
        ' rather than continuing that run.
        Assert.Equal({"0,20", "220,20", "440,20", "0,140", "0,20"}, e.Select(Function(x) x.X & "," & x.Y))
        ' Normal barcodes are 110 high, and the QR element is 140 high.
        Assert.Equal({110, 110, 110, 110, 140}, e.Select(Function(x) x.Height))
        Assert.Equal("WARD,1", e(4).BarcodeContent)
        ' An unknown page or sheet is reported in the JSON error member rather than as a status
        ' code.
        Assert.Equal("Invalid Page", DirectCast(Sheets().AddTitle(id, -1, "x", BarcodePageElementTypes.Text), JsonResult).Data.error)
        Assert.Equal("Invalid Sheet", DirectCast(Sheets().AddPageToSheet(-1), JsonResult).Data.error)
        Assert.IsType(Of HttpStatusCodeResult)(Sheets().Edit(CType(Nothing, Integer?)))
    End Sub

    <Fact>
    Public Sub OnlyBarcodeSheetAdministratorsChangeSheets()
        Dim id As Integer = DirectCast(Sheets().Create(), JsonResult).Data.id
        Dim page = Sheet(id).Pages(0).BarcodePageID
        ' A local check that the result is a 403 status. A result of any other type throws instead
        ' of returning False.
        Dim forbidden = Function(r As ActionResult) DirectCast(r, HttpStatusCodeResult).StatusCode = 403
        Assert.True(forbidden(Sheets("TEMPLATE2").Create()))
        Assert.True(forbidden(Sheets("TEMPLATE2").Edit(New BarcodeSheet With {.BarcodeSheetID = id, .Description = "X"})))
        Assert.True(forbidden(Sheets("TEMPLATE2").AddPageToSheet(id)))
        Assert.True(forbidden(Sheets("TEMPLATE2").AddTitle(id, page, "X", BarcodePageElementTypes.Title)))
        Assert.True(forbidden(Sheets("TEMPLATE2").AddBarcodesToPage(id, page, "1", "X", BarcodePageElementTypes.Normal)))
        Assert.True(forbidden(Sheets("TEMPLATE2").DeletePage(page)))
        ' Element id 0 need not exist, because the refusal comes before any lookup could matter.
        Assert.True(forbidden(Sheets("TEMPLATE2").DeleteBarcode(0)))
        Assert.True(forbidden(Sheets("TEMPLATE2").DeleteConfirmed(id)))
        ' The sheet is unchanged after all the refused calls: one page with no elements.
        Assert.Single(Sheet(id).Pages)
        Assert.Empty(Sheet(id).Pages(0).PageElements)
    End Sub

    <Fact>
    Public Sub MiscBarcodesAreFoundByName()
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
        Dim controller = DatabaseFixture.Prepare(New MiscBarcodesController())
        ' The search term "MAIN" matches "Main Pharmacy" regardless of case, keyed by its id "1".
        Assert.Equal({New KeyValuePair(Of String, String)("1", "Main Pharmacy")}, DirectCast(controller.MiscBarcodesSearch("MAIN").Data, IEnumerable(Of KeyValuePair(Of String, String))))
        ' An empty term returns Nothing rather than an empty JSON result.
        Assert.Null(controller.MiscBarcodesSearch(""))
    End Sub
End Class
