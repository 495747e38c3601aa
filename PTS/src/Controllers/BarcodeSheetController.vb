Imports System.Data.Entity
Imports System.Net
Imports System.Security.Claims
Imports System.Web.Mvc
Imports Microsoft.AspNet.Identity
Imports PagedList
Imports PTSModels
Imports PTS.My.Resources

Namespace Controllers
''' <summary>
''' Manages barcode sheets, their pages and the elements on those pages through
''' ApplicationDbContext, opening a fresh context in each action. Every POST action first reads the
''' user's BARCODESHEETS claim and answers 403 unless it equals "ADMIN". Most change actions answer
''' client script with JSON carrying success and error, send any exception to Elmah, and return its
''' message. Create makes a sheet with one empty page. AddPageToSheet, AddTitle and
''' AddBarcodesToPage then grow it, DeletePage and DeleteBarcode shrink it, and the two chooser
''' actions return partial views built from GetBarcodeSheet and ViewBag.
''' </summary>
Public Class BarcodeSheetController
    Inherits System.Web.Mvc.Controller

    Function Index() As ActionResult
        Return View()
    End Function

    <HttpPost> <ValidateAntiForgeryToken>
    Function Create() As ActionResult

        Using db = New ApplicationDbContext()

            ' Takes the first BARCODESHEETS claim value. A user without that claim gets Nothing,
            ' which VB compares as an empty string, so they are refused as well.
            If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BARCODESHEETS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            ' The number only feeds the default description and is derived from the row count, not
            ' from keys. With four sheets stored, the new one is described as "... 5".
            Dim NewSessionNumber = db.BarcodeSheets.Select(Function(b) b).Count() + 1
            Dim s As New BarcodeSheet With {.Description = DisplayResources._New & " " & DisplayResources.BarcodeSheet & " " & NewSessionNumber.ToString}
            With s
                .Pages = New List(Of BarcodePage)
                ' The page's BarcodeSheetID is copied before anything is saved. What ties the page
                ' to the sheet is its place in the Pages collection, so adding the sheet inserts
                ' both rows.
                .Pages.Add(New BarcodePage With {.BarcodeSheetID = .BarcodeSheetID})
            End With

            Try
                db.BarcodeSheets.Add(s)
                db.SaveChanges()
                ' The ID is read after SaveChanges so the client receives the saved sheet's ID. A
                ' failure reports -1 instead.
                Return Json(New With {.success = True, .error = "", .id = s.BarcodeSheetID}, JsonRequestBehavior.AllowGet)
            Catch ex As Exception
                Return Json(New With {.success = False, .error = ex.Message, .id = -1}, JsonRequestBehavior.AllowGet)
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Shows the sheet editor and needs no claim. A missing id gives 400 and an unknown sheet gives
    ''' 404.
    ''' </summary>
    Function Edit(ByVal id As Int32?) As ActionResult

        If IsNothing(id) Then
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If

        Using db = New ApplicationDbContext()
            Dim b = db.GetBarcodeSheet(id.Value)

            If IsNothing(b) Then Return HttpNotFound()
            Return View(b)
        End Using
    End Function


    ''' <summary>
    ''' Request validation is off so posted fields may hold markup. Each posted element, page and
    ''' the sheet itself is marked Modified and written back as a whole. Nothing is inserted or
    ''' deleted here, so elements missing from the post stay in the database. An invalid model state
    ''' skips the save, and the posted object is redisplayed either way.
    ''' </summary>
    <HttpPost> <ValidateInput(False)>
    Function Edit(barcodeSheet As BarcodeSheet) As ActionResult
        Using db = New ApplicationDbContext()

            If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BARCODESHEETS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If


            If ModelState.IsValid Then

                ' Attach the modified object and its child object(s) to the object context
                If Not IsNothing(barcodeSheet.Pages) Then
                    ' Pages and their elements are visited only when the posted graph includes
                    ' them, so a post without Pages updates just the sheet row.
                    For Each p In barcodeSheet.Pages
                        If Not IsNothing(p.PageElements) Then
                            For Each e In p.PageElements
                                Try
                                    db.Entry(e).State = EntityState.Modified
                                Catch ex As Exception
                                    Throw
                                End Try
                            Next
                        End If

                        ' The page is marked after its elements, which puts every object in the
                        ' posted tree into the Modified state before the single SaveChanges.
                        db.Entry(p).State = EntityState.Modified
                    Next
                End If

                db.Entry(barcodeSheet).State = EntityState.Modified

                db.SaveChanges()
            End If

            Return View(barcodeSheet)
        End Using
    End Function


    ''' <summary>
    ''' ActionName maps POSTs to Delete onto this method. If GetBarcodeSheet finds no sheet, Remove
    ''' receives Nothing and throws, and that ends in the failure JSON below.
    ''' </summary>
    <ActionName("Delete")> <HttpPost>
    Public Function DeleteConfirmed(ByVal id As Integer) As ActionResult
        Using db = New ApplicationDbContext()

            If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BARCODESHEETS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            End If

            Dim s = db.GetBarcodeSheet(id)

            Try
                db.BarcodeSheets.Remove(s)
                db.SaveChanges()
                Return Json(New With {.success = True, .error = ""}, JsonRequestBehavior.AllowGet)
            Catch ex As Exception
                Try
                    ' Logging sits in its own Try so that a failure inside Elmah cannot replace
                    ' the JSON error response.
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch exLog As Exception
                End Try

                Return Json(New With {.success = False, .error = ex.Message}, JsonRequestBehavior.AllowGet)
            End Try

        End Using
    End Function


    ''' <summary>
    ''' Returns the matches as JSON for an autocomplete-style lookup. An empty or missing q returns
    ''' Nothing, which MVC sends as an empty response.
    ''' </summary>
    Function BarcodeSheetsSearch(q As String) As JsonResult
        Using db = New ApplicationDbContext()
            If q <> "" Then
                Dim brcds = db.SearchBarcodeSheets(q)
                Return Json(brcds, JsonRequestBehavior.AllowGet)
            End If
        End Using

        Return Nothing
    End Function

    <HttpPost> <ValidateAntiForgeryToken>
    Function DeleteBarcode(ByVal barcodeId As Integer) As ActionResult
        Try
            Using db = New ApplicationDbContext()

                If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BARCODESHEETS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                ' An id that matches no element deletes nothing, yet still reports success.
                Dim be = db.BarcodePageElements.Where(Function(b) b.BarcodePageElementID = barcodeId).FirstOrDefault()
                If Not IsNothing(be) Then
                    db.Entry(be).State = EntityState.Deleted
                    db.SaveChanges()
                End If
            End Using
            Return Json(New With {.success = True, .error = ""}, JsonRequestBehavior.AllowGet)

        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
            Catch exLog As Exception
            End Try
            Return Json(New With {.success = False, .error = ex.Message}, JsonRequestBehavior.AllowGet)
        End Try
    End Function

    ''' <summary>
    ''' Loads the key/value barcode list for the current user and the chosen list type, and passes
    ''' the sheet and type through ViewBag. The view renders after the context is disposed, so it
    ''' can use only what these calls already loaded.
    ''' </summary>
    Function GetBarcodesChooser(whichBarcodes As BarcodeListTypes, barcodeSheetId As Integer) As PartialViewResult
        Dim brcds As IEnumerable(Of KeyValuePair(Of String, String))
        Dim s As BarcodeSheet
        Using db = New ApplicationDbContext()
            brcds = db.GetBarcodeList(User.Identity.GetUserId(), whichBarcodes)
            s = db.GetBarcodeSheet(barcodeSheetId)
            ViewBag.barcodeSheet = s
            ViewBag.whichBarcodes = whichBarcodes
        End Using
        Return PartialView("ChooseBarcodes", brcds)
    End Function

    ''' <summary>
    ''' Returns the title chooser partial view, with the sheet both as its model and in ViewBag and
    ''' the element type in ViewBag.
    ''' </summary>
    Function GetTitleChooser(barcodeSheetId As Integer, typeOfTitle As BarcodePageElementTypes) As PartialViewResult
        Dim s As BarcodeSheet
        Using db = New ApplicationDbContext()
            s = db.GetBarcodeSheet(barcodeSheetId)
            ViewBag.barcodeSheet = s
            ViewBag.typeOfTitle = typeOfTitle
        End Using
        Return PartialView("ChooseTitle", s)
    End Function

    <HttpPost> <ValidateAntiForgeryToken>
    Function AddTitle(barcodeSheetId As Integer, pageId As Integer, text As String, typeOfTitle As BarcodePageElementTypes) As ActionResult
        Try
            Using db = New ApplicationDbContext()
                If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BARCODESHEETS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                ' The page must belong to the given sheet. A sheet ID that resolves to Nothing
                ' throws on .Pages and ends in the failure JSON.
                Dim page = db.GetBarcodeSheet(barcodeSheetId).Pages.Where(Function(p) p.BarcodePageID = pageId).FirstOrDefault()

                If IsNothing(page) Then
                    Return Json(New With {.success = False, .error = "Invalid Page"}, JsonRequestBehavior.AllowGet)
                End If

                Dim be As BarcodePageElement
                ' A Title becomes a borderless 795×50 banner at Y 20. Any other type becomes a
                ' bordered 350×350 box at the same origin. Both are centred text with empty
                ' barcode content.
                If typeOfTitle = BarcodePageElementTypes.Title Then
                    be = New BarcodePageElement With {.BarcodeContent = "", .BarcodeLabel = text, .BarcodePageID = page.BarcodePageID, .BarcodePageElementType = typeOfTitle, .Height = 50, .Width = 795, .X = 0, .Y = 20, .ZIndex = 1, .Border = 0, .TextAlign = "text-center"}
                Else
                    be = New BarcodePageElement With {.BarcodeContent = "", .BarcodeLabel = text, .BarcodePageID = page.BarcodePageID, .BarcodePageElementType = typeOfTitle, .Height = 350, .Width = 350, .X = 0, .Y = 20, .ZIndex = 1, .Border = 1, .TextAlign = "text-center"}
                End If
                ' Adding to the tracked page's collection is enough for SaveChanges to insert the
                ' element.
                page.PageElements.Add(be)
                db.SaveChanges()
            End Using

            Return Json(New With {.success = True, .error = ""}, JsonRequestBehavior.AllowGet)
        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
            Catch exLog As Exception
            End Try
            Return Json(New With {.success = False, .error = ex.Message}, JsonRequestBehavior.AllowGet)
        End Try
    End Function


    <HttpPost> <ValidateAntiForgeryToken>
    Function AddPageToSheet(barcodeSheetId As Integer) As ActionResult
        Using db = New ApplicationDbContext()
            Try

                If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BARCODESHEETS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim b As BarcodeSheet = db.GetBarcodeSheet(barcodeSheetId)

                If Not IsNothing(b) Then
                    ' The sheet may come back with Pages unset, so the list is created before the
                    ' new page is added.
                    If IsNothing(b.Pages) Then
                        b.Pages = New List(Of BarcodePage)
                    End If
                    b.Pages.Add(New BarcodePage With {.BarcodeSheetID = barcodeSheetId})
                    db.SaveChanges()
                    Return Json(New With {.success = True, .error = ""}, JsonRequestBehavior.AllowGet)
                Else
                    Return Json(New With {.success = False, .error = "Invalid Sheet"}, JsonRequestBehavior.AllowGet)
                End If

            Catch ex As Exception
                Try
                    Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
                Catch exLog As Exception
                End Try
                Return Json(New With {.success = False, .error = ex.Message}, JsonRequestBehavior.AllowGet)
            End Try
        End Using
    End Function

    <HttpPost> <ValidateAntiForgeryToken>
    Function DeletePage(ByVal barcodePageId As Integer) As ActionResult

        Try
            Using db = New ApplicationDbContext()

                If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BARCODESHEETS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                ' As with DeleteBarcode, an unknown page id deletes nothing and still reports
                ' success.
                Dim be = db.BarcodePages.Where(Function(b) b.BarcodePageID = barcodePageId).FirstOrDefault()
                If Not IsNothing(be) Then
                    db.Entry(be).State = EntityState.Deleted
                    db.SaveChanges()
                End If
            End Using
            Return Json(New With {.success = True, .error = ""}, JsonRequestBehavior.AllowGet)

        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
            Catch exLog As Exception
            End Try
            Return Json(New With {.success = False, .error = ex.Message}, JsonRequestBehavior.AllowGet)
        End Try
    End Function

    ''' <summary>
    ''' Request validation is off so label text is not rejected. The IDs and labels arrive as two
    ''' comma-separated lists that pair up by position.
    ''' </summary>
    <HttpPost> <ValidateAntiForgeryToken> <ValidateInput(False)>
    Function AddBarcodesToPage(barcodeSheetId As Integer, pageId As Integer, barcodeIds As String, barcodeLabels As String, typeOfBarcode As BarcodePageElementTypes) As ActionResult
        Try
            Using db = New ApplicationDbContext()
                If TryCast(User.Identity, ClaimsIdentity).Claims.Where(Function(c) c.Type = "BARCODESHEETS").Select(Function(c) c.Value).FirstOrDefault() <> "ADMIN" Then
                    Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
                End If

                Dim page = db.GetBarcodeSheet(barcodeSheetId).Pages.Where(Function(p) p.BarcodePageID = pageId).FirstOrDefault()

                If IsNothing(page) Then
                    Return Json(New With {.success = False, .error = "Invalid Page"}, JsonRequestBehavior.AllowGet)
                End If

                ' Because commas separate the IDs, a QR payload that needs literal commas sends
                ' them as "~", and they are turned back into commas below.
                Dim bids As String() = Split(barcodeIds, ",")
                Dim e As BarcodePageElement = Nothing
                Dim labels As String() = Split(barcodeLabels, ",")
                Dim label As String = ""
                Dim pagerow As Integer = 1
                Dim currentRow As Integer = 1
                Dim currentX As Integer = 0
                Dim currentY As Integer = 0

                ' pagerow cycles through three columns at X 0, 220 and 440, and currentRow steps Y
                ' down by 120 from 20. Five barcodes land at (0,20), (220,20), (440,20), (0,140)
                ' and (220,140).
                For i As Integer = 0 To bids.Count() - 1
                    If pagerow = 1 Then
                        currentX = 0
                        currentY = ((currentRow - 1) * 120) + 20
                        pagerow += 1
                    ElseIf pagerow = 2 Then
                        currentX = 220
                        currentY = ((currentRow - 1) * 120) + 20
                        pagerow += 1
                    ElseIf pagerow = 3 Then
                        currentX = 440
                        currentY = ((currentRow - 1) * 120) + 20
                        pagerow = 1
                        currentRow += 1
                    End If

                    ' If there are fewer labels than IDs, this index throws. The exception reaches
                    ' the failure JSON before SaveChanges, so nothing is stored.
                    label = labels(i)
                    ' Only Normal (200×110) and QR (200×140) build a new element. Each sits at the
                    ' computed column and row position with centred text.
                    Select Case typeOfBarcode
                        Case BarcodePageElementTypes.Normal
                            e = New BarcodePageElement With {.BarcodeContent = (bids(i)).Trim(), .BarcodeLabel = label, .BarcodePageID = page.BarcodePageID, .BarcodePageElementType = typeOfBarcode, .Height = 110, .Width = 200, .X = currentX, .Y = currentY, .ZIndex = 1, .Border = 0, .TextAlign = "text-center"}
                        Case BarcodePageElementTypes.QR
                            e = New BarcodePageElement With {.BarcodeContent = (bids(i).Replace("~", ",")).Trim(), .BarcodeLabel = label, .BarcodePageID = page.BarcodePageID, .BarcodePageElementType = typeOfBarcode, .Height = 140, .Width = 200, .X = currentX, .Y = currentY, .ZIndex = 1, .Border = 0, .TextAlign = "text-center"}
                    End Select
                    page.PageElements.Add(e)
                Next

                ' One SaveChanges after the loop means the whole batch is stored together or not
                ' at all.
                db.SaveChanges()
            End Using

            Return Json(New With {.success = True, .error = ""}, JsonRequestBehavior.AllowGet)
        Catch ex As Exception
            Try
                Elmah.ErrorSignal.FromCurrentContext().Raise(ex)
            Catch exLog As Exception
            End Try
            Return Json(New With {.success = False, .error = ex.Message}, JsonRequestBehavior.AllowGet)
        End Try
    End Function
End Class
End Namespace
