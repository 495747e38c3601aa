Imports System.Web.Mvc
Imports PTS.Controllers

<Collection("Database")>
Public Class PrinterTests

    ''' <summary>
    ''' Signs the user in before preparing the controller. Because each call signs in again, a test
    ''' can switch user per call, and a plain Printers() goes back to the administrator.
    ''' </summary>
    Private Shared Function Printers(Optional userId As String = DatabaseFixture.AdminId) As PrintersController
        DatabaseFixture.SignIn(userId)
        Return DatabaseFixture.Prepare(New PrintersController())
    End Function

    ''' <summary>
    ''' Reads the printer's dispensary rows untracked, in a fresh context, so each call sees what is
    ''' stored now.
    ''' </summary>
    Private Shared Function Rows(printerId As Integer) As List(Of DispensaryPrinter)
        Using db As New ApplicationDbContext
            Return db.DispensaryPrinters.AsNoTracking().Where(Function(d) d.PrinterID = printerId).ToList()
        End Using
    End Function

    <Fact>
    Public Sub APrinterIsCreatedFoundEditedAndDeleted()
        ' Create returns the Edit partial with the new printer as its model. Its first argument
        ' "1" links the printer to dispensary 1, as the single row read below shows.
        Dim created = Assert.IsType(Of PartialViewResult)(Printers().Create("1", "PTS_WARD_A", "", "Ward A labels"))
        Assert.Equal("Edit", created.ViewName)
        Dim p = Assert.IsType(Of Printer)(created.Model)
        Assert.Equal("PTS_WARD_A", p.Path)
        ' With an empty third argument, the link row is not marked as an automated default.
        Assert.Equal("", Rows(p.PrinterID).Single().isAutomatedDefault)
        ' The search ignores case and pairs each printer ID, as text, with its description.
        Dim found = Assert.IsAssignableFrom(Of IEnumerable(Of KeyValuePair(Of String, String)))(Printers().PrintersSearch("ward a").Data)
        Assert.Contains(New KeyValuePair(Of String, String)(CStr(p.PrinterID), "Ward A labels"), found)
        Assert.True(DirectCast(Printers().Edit(New Printer With {.PrinterID = p.PrinterID, .Description = "Ward A", .Path = "PTS_LABELS"}), JsonResult).Data.success)
        Dim edit = Assert.IsType(Of PartialViewResult)(Printers().Edit(p.PrinterID))
        ' The edit form shows the path saved by the previous call.
        Assert.Equal("PTS_LABELS", DirectCast(edit.Model, Printer).Path)
        Assert.True(DirectCast(Printers().DeleteConfirmed(p.PrinterID), JsonResult).Data.success)
        ' After deletion, Edit finds nothing, and the printer's dispensary rows were deleted with
        ' it.
        Assert.IsType(Of HttpNotFoundResult)(Printers().Edit(p.PrinterID))
        Assert.Empty(Rows(p.PrinterID))
    End Sub

    <Fact>
    Public Sub DispensariesAreAddedWithTheirAutomatedDefaultsAndRemoved()
        Dim p = DirectCast(DirectCast(Printers().Create("1", "PTS_TYPES", "", "Types"), PartialViewResult).Model, Printer)
        ' The chooser for the new printer with False offers nothing, while the one for printer 0
        ' with True offers dispensary 1.
        Assert.Empty(DirectCast(Printers().GetDispensariesChooser(p.PrinterID, False).Model, IEnumerable(Of Dispensary)))
        Assert.Contains(DirectCast(Printers().GetDispensariesChooser(0, True).Model, IEnumerable(Of Dispensary)), Function(d) d.DispensaryID = 1)
        Assert.Contains(DirectCast(DirectCast(Printers().GetPrescriptionTypeList(New List(Of Integer) From {1}), PartialViewResult).Model, IEnumerable(Of PrescriptionType)), Function(t) t.PrescriptionTypeID = 1)
        ' Removing dispensary 1 deletes the printer's only link row.
        Assert.IsType(Of PartialViewResult)(Printers().RemoveDispensaryFromPrinter(p.PrinterID, 1))
        Assert.Empty(Rows(p.PrinterID))
        ' Being the automated default for type 1 in dispensary 1 takes type 1 from the other printers there.
        Dim list = Assert.IsType(Of PartialViewResult)(Printers().AddDispensariesToPrinter(p.PrinterID, "1", "1"))
        Assert.Equal("DispensariesList", list.ViewName)
        ' The new printer becomes the default, and printer 2, the other printer in dispensary 1,
        ' loses the mark.
        Assert.Equal("1", Rows(p.PrinterID).Single().isAutomatedDefault)
        Assert.Equal("", Rows(2).Single().isAutomatedDefault)
        ' Deleting the new printer does not restore printer 2's mark, so it is written back by
        ' SQL.
        Printers().DeleteConfirmed(p.PrinterID)
        Using db As New ApplicationDbContext
            db.Database.ExecuteSqlCommand("UPDATE DispensaryPrinters SET isAutomatedDefault = '1' WHERE PrinterID = 2")
        End Using
    End Sub

    <Fact>
    Public Sub APrinterInUseIsNotOfferedForDeletion()
        ' A prescription printed on printer 2 puts that printer in use.
        LabelTests.NewPrescription(PrescriptionType.LabelStyles.Normal, 2)
        Dim controller = Printers()
        controller.Edit(2)
        Assert.False(controller.ViewBag.CanDelete)
        Dim unused = DirectCast(DirectCast(Printers().Create("1", "PTS_SPARE", "", ""), PartialViewResult).Model, Printer)
        ' An empty description is replaced by the New and Printer resources joined by a space.
        Assert.Equal(PTS.My.Resources.DisplayResources._New & " " & PTS.My.Resources.DisplayResources.Printer, unused.Description)
        controller = Printers()
        controller.Edit(unused.PrinterID)
        Assert.True(controller.ViewBag.CanDelete)
    End Sub

    <Fact>
    Public Sub OnlyPrinterAdministratorsChangePrinters()
        ' Any result other than an HttpStatusCodeResult fails the cast, and so fails the test.
        Dim forbidden = Function(r As ActionResult) DirectCast(r, HttpStatusCodeResult).StatusCode = 403
        ' Every change attempted as TEMPLATE2 is refused with 403.
        Assert.True(forbidden(Printers("TEMPLATE2").Create("1", "PTS_X", "", "X")))
        Assert.True(forbidden(Printers("TEMPLATE2").Edit(New Printer With {.PrinterID = 2, .Description = "X", .Path = "X"})))
        Assert.True(forbidden(Printers("TEMPLATE2").DeleteConfirmed(2)))
        Assert.True(forbidden(Printers("TEMPLATE2").AddDispensariesToPrinter(2, "1", "")))
        Assert.True(forbidden(Printers("TEMPLATE2").RemoveDispensaryFromPrinter(2, 1)))
        Using db As New ApplicationDbContext
            ' None of the refused calls changed printer 2's path or its single dispensary row.
            Assert.Equal("PTS_LABELS", db.GetPrinter(2).Path)
            Assert.Equal(1, db.DispensaryPrinters.Count(Function(d) d.PrinterID = 2))
        End Using
    End Sub

    <Fact>
    Public Sub ClearingThePrintQueueReportsThatThereIsNoWindowsSpooler()
        Dim result = Assert.IsType(Of JsonResult)(Printers().ClearPrintQueue())
        ' The JSON reports failure and carries a non-empty error message.
        Assert.False(result.Data.success)
        Assert.NotEmpty(CStr(result.Data.error))
    End Sub
End Class
