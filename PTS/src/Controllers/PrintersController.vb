Imports System.Data.Entity
Imports System.Linq.Expressions
Imports System.Net
Imports System.Security.Claims
Imports System.Web.Mvc
Imports Elmah
Imports Microsoft.AspNet.Identity
Imports PagedList
Imports PTSModels

Namespace Controllers
Public Class PrintersController
    Inherits System.Web.Mvc.Controller

    Function Index() As ActionResult
        Return View()
    End Function

    Public Function PrintersSearch(q As String) As JsonResult
        Using db As New ApplicationDbContext
            If q <> "" Then
                Dim printers = db.SearchPrintersForUser(User.Identity.GetUserId, q)
                Return Json(printers, JsonRequestBehavior.AllowGet)
            End If
            Return Nothing
        End Using
    End Function

    Function Edit(id As Integer?) As ActionResult
        '   This controller is called when the "Update" button is clicked in a Modal window.
        '   The purpose of this routine is:
        '       1. Get the information necessary to populate the view, which is a form.
        '       2. As the view is being loaded, the form data will be (data)bound to the model.
        Dim canDelete As Boolean = True  'True means yes, it is possible to delete this Printer.
        If IsNothing(id) Then
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End If
        Using db As New ApplicationDbContext
            Dim printer As Printer = db.GetPrinter(id)
            If IsNothing(printer) Then
                Return HttpNotFound()
            End If
            'This fancy little statement checks to see if there are any Prescriptions for this 
            '   Printer that have not yet printed. We can't delete the Printer if they are 
            '   currently in the queue, trying to print.
            Dim qResult As Integer = (From p In db.Prescriptions
                                      Where p.PrinterId = printer.PrinterID
                                      Select p).Count
            'If there are prescriptions for this printer, you should not be allowed to delete it.
            If qResult > 0 Then canDelete = False
            ViewBag.CanDelete = canDelete
            Return PartialView(printer)
        End Using
    End Function

    <HttpPost()>
    <ValidateAntiForgeryToken()>
    Function Edit(printer As Printer) As ActionResult

        Using db As New ApplicationDbContext
            Dim isAdmin As Boolean =
                (From c As Claim In TryCast(User.Identity, ClaimsIdentity).Claims
                 Where c.Type = "PRINTERS"
                 Select c.Value).FirstOrDefault = "ADMIN"
            If Not isAdmin Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            If ModelState.IsValid Then
                db.Entry(printer).State = EntityState.Modified
                db.SaveChanges()
                Return Json(New With {.success = True}, JsonRequestBehavior.AllowGet)
            End If
            Dim canDelete As Boolean = True  'True means yes, it is possible to delete this Printer.
            'This fancy little statement checks to see if there are any Prescriptions for this 
            '   Printer that have not yet printed. We can't delete the Printer if they are 
            '   currently in the queue, trying to print.
            Dim qResult As Integer = (From p In db.Prescriptions
                                      Where p.PrinterId = printer.PrinterID
                                      Select p).Count
            'If there are prescriptions for this printer, you should not be allowed to delete it.
            If qResult > 0 Then canDelete = False
            ViewBag.CanDelete = canDelete
            printer.DispensaryPrinters = db.GetPrinter(printer.PrinterID).DispensaryPrinters
            Return PartialView(printer)
        End Using
    End Function

    <HttpPost()>
    <ValidateAntiForgeryToken()>
    Function Create(DispensaryIds As String, Path As String, prescriptionTypeIds As String, Optional Description As String = "") As ActionResult
        Using db As New ApplicationDbContext
            Dim newPrinter As Printer
            Dim identity As ClaimsIdentity = TryCast(User.Identity, ClaimsIdentity)
            If Description = "" Then Description = My.Resources.DisplayResources._New & " " & My.Resources.DisplayResources.Printer
            Dim isAdmin As Boolean = identity.Claims.Where(Function(c) c.Type = "PRINTERS").Select(Function(c) c.Value).FirstOrDefault = "ADMIN"
            If Not isAdmin Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            newPrinter = New Printer With {.Description = Description, .Path = Path}
            Try
                db.Printers.Add(newPrinter)
                db.SaveChanges()
                '--- Add lines to the DispensaryPrinters join table ---
                For Each intId As Integer In Split(DispensaryIds, ",").Select(Function(b) Integer.Parse(b)).ToArray()
                    Dim nonValidPrescriptionTypes As Integer()
                    Dim disp As Dispensary = db.GetDispensary(intId)
                    If Not IsNothing(disp) Then
                        If prescriptionTypeIds <> "" AndAlso Not IsNothing(prescriptionTypeIds) Then
                            ' --- if asking for a subset of PrescriptionTypes for automated default, an ----
                            ' --- additional step is required                                           ----
                            Dim a$() = Split(prescriptionTypeIds, ",")
                            Dim prIntIds() As Integer = a.Select(Function(b) Integer.Parse(b)).ToArray()
                            Dim validPrintersTypes() As Integer = (From d In db.Dispensaries From t In d.PrescriptionTypes Where d.DispensaryID = intId Select t.PrescriptionTypeID).ToArray
                            nonValidPrescriptionTypes = prIntIds.Where(Function(x) validPrintersTypes.Contains(x)).ToArray()
                            disp.DispensaryPrinters.Add(New DispensaryPrinter With {.DispensaryID = disp.DispensaryID, .PrinterID = newPrinter.PrinterID, .isAutomatedDefault = String.Join(",", nonValidPrescriptionTypes)})
                        Else
                            disp.DispensaryPrinters.Add(New DispensaryPrinter With {.DispensaryID = disp.DispensaryID, .PrinterID = newPrinter.PrinterID, .isAutomatedDefault = ""})
                        End If
                    End If
                    db.SaveChanges()

                    If prescriptionTypeIds <> "" AndAlso Not IsNothing(prescriptionTypeIds) Then

                        Dim qResult As List(Of DispensaryPrinter) = (From d In db.Dispensaries
                                                                     From p In d.DispensaryPrinters
                                                                     Where d.DispensaryID = intId And p.PrinterID <> newPrinter.PrinterID
                                                                     Select p).ToList
                        For Each Printer As DispensaryPrinter In qResult
                            If Printer.isAutomatedDefault <> "" Then
                                'Verify the existing printer automated defaults does not consider this prescription type id
                                'Remove it from the list
                                Dim existingPDefaults() As Integer = Split(Printer.isAutomatedDefault, ",").Select(Function(a) Integer.Parse(a)).ToArray()
                                Dim existingPDefaultsVer() As Integer = existingPDefaults.Where(Function(a) Not nonValidPrescriptionTypes.Contains(a)).ToArray()
                                Printer.isAutomatedDefault = String.Join(",", existingPDefaultsVer)
                            End If
                        Next
                        db.SaveChanges()
                    End If
                    disp = Nothing
                Next

                newPrinter = db.GetPrinter(newPrinter.PrinterID)

            Catch ex As Exception
                Try
                    ErrorSignal.FromCurrentContext.Raise(ex)
                Catch e2 As Exception
                    '  Do nothing; leave the original exception intact.
                End Try
                Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
            End Try
            Return PartialView("Edit", newPrinter)
        End Using
    End Function

    <HttpPost()>
    <ActionName("Delete")>
    Function DeleteConfirmed(id As Long) As ActionResult
        Using db As New ApplicationDbContext
            Dim isAdmin As Boolean =
                (From c As Claim In TryCast(User.Identity, ClaimsIdentity).Claims
                 Where c.Type = "PRINTERS"
                 Select c.Value).FirstOrDefault = "ADMIN"
            If Not isAdmin Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            Dim printer As Printer = db.GetPrinter(CInt(id))
            Try

                db.Printers.Remove(printer)
                db.SaveChanges()
                Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)

            Catch ex As Exception
                Try
                    ErrorSignal.FromCurrentContext.Raise(ex)
                Catch e2 As Exception
                    '  Do nothing; leave the original exception intact.
                End Try
                Return Json(New With {.success = False, .[error] = ex.Message}, JsonRequestBehavior.AllowGet)
            End Try
        End Using
    End Function

    Function AddDispensariesToPrinter(printerId As Integer, dispensaryIds As String, prescriptionTypeIds As String)
        Using db As New ApplicationDbContext
            Dim isAdmin As Boolean =
                (From c As Claim In TryCast(User.Identity, ClaimsIdentity).Claims
                 Where c.Type = "PRINTERS"
                 Select c.Value).FirstOrDefault = "ADMIN"
            If Not isAdmin Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            Dim thisPrinter As Printer = db.GetPrinter(printerId)
            Dim tx As DbContextTransaction = db.Database.BeginTransaction()
            Try
                For Each intId As Integer In Split(dispensaryIds, ",").Select(Function(b) Integer.Parse(b)).ToArray()
                    Dim nonValidPrescriptionTypes() As Integer
                    Dim disp As Dispensary = db.GetDispensary(intId)
                    If Not IsNothing(disp) Then
                        If prescriptionTypeIds <> "" AndAlso Not IsNothing(prescriptionTypeIds) Then

                            Dim a$() = Split(prescriptionTypeIds, ",")
                            Dim prIntIds() As Integer = a.Select(Function(b) Integer.Parse(b)).ToArray()
                            Dim validPrintersTypes() As Integer = (From d In db.Dispensaries From t In d.PrescriptionTypes Where d.DispensaryID = intId Select t.PrescriptionTypeID).ToArray
                            nonValidPrescriptionTypes = prIntIds.Where(Function(x) validPrintersTypes.Contains(x)).ToArray()
                            disp.DispensaryPrinters.Add(New DispensaryPrinter With {.DispensaryID = disp.DispensaryID, .PrinterID = thisPrinter.PrinterID, .isAutomatedDefault = String.Join(",", nonValidPrescriptionTypes)})
                        Else
                            disp.DispensaryPrinters.Add(New DispensaryPrinter With {.DispensaryID = disp.DispensaryID, .PrinterID = thisPrinter.PrinterID, .isAutomatedDefault = ""})

                        End If
                    End If
                    db.SaveChanges()

                    'Verify the existing printer automated defaults does not consider this prescription type id
                    'Remove it from the list
                    If prescriptionTypeIds <> "" AndAlso Not IsNothing(prescriptionTypeIds) Then

                        Dim qResult As List(Of DispensaryPrinter) = (From d In db.Dispensaries
                                                                     From p In d.DispensaryPrinters
                                                                     Where d.DispensaryID = intId And p.PrinterID <> thisPrinter.PrinterID
                                                                     Select p).ToList
                        For Each Printer As DispensaryPrinter In qResult
                            If Printer.isAutomatedDefault <> "" Then
                                Dim existingPDefaults() As Integer = Split(Printer.isAutomatedDefault, ",").Select(Function(a) Integer.Parse(a)).ToArray()
                                Dim existingPDefaultsVer() As Integer = existingPDefaults.Where(Function(a) Not nonValidPrescriptionTypes.Contains(a)).ToArray()
                                Printer.isAutomatedDefault = String.Join(",", existingPDefaultsVer)
                            End If
                        Next
                        db.SaveChanges()
                    End If
                    disp = Nothing
                Next
                tx.Commit()
                thisPrinter = db.GetPrinter(printerId)
                ViewBag.printerId = printerId
                Return PartialView("DispensariesList", db.DispensaryPrinters.Where(Function(p) p.PrinterID = printerId).Include(Function(a) a.Dispensary).Include(Function(b) b.Printer).ToList)

            Catch ex As Exception
                Try
                    ErrorSignal.FromCurrentContext.Raise(ex)
                Catch e2 As Exception
                    '  Do nothing; leave the original exception intact.
                End Try

                Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
            End Try
        End Using
    End Function

    Function RemoveDispensaryFromPrinter(printerId As Integer, dispensaryId As Integer)
        Using db As New ApplicationDbContext
            Dim isAdmin As Boolean =
                (From c As Claim In TryCast(User.Identity, ClaimsIdentity).Claims
                 Where c.Type = "PRINTERS"
                 Select c.Value).FirstOrDefault = "ADMIN"
            If Not isAdmin Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
            Dim p As Printer
            Try
                Dim dp As DispensaryPrinter = (From rec As DispensaryPrinter In db.DispensaryPrinters
                                               Where rec.PrinterID = printerId And rec.DispensaryID = dispensaryId).FirstOrDefault
                db.DispensaryPrinters.Remove(dp)
                db.SaveChanges()

            Catch ex As Exception
                Try
                    ErrorSignal.FromCurrentContext.Raise(ex)
                Catch e2 As Exception
                    '  Do nothing; leave the original exception intact.
                End Try
                Return New HttpStatusCodeResult(HttpStatusCode.InternalServerError)
            End Try
            p = db.GetPrinter(printerId)
            Return PartialView("DispensariesList", p.DispensaryPrinters)
        End Using
    End Function

    '   Called from within the _DispensariesChooser Partial View.
    Function GetDispensariesChooser(printerId As Integer, ShowPath As Boolean) As PartialViewResult
        Using db As New ApplicationDbContext
            Dim dispensaries As IEnumerable(Of Dispensary)
            If printerId = 0 Then
                dispensaries = db.GetDispensaryListForUser(User.Identity.GetUserId)
            Else
                dispensaries = db.getRemainingDispensariesForPrinter(printerId)
            End If
            ViewBag.ShowPath = ShowPath
            Return PartialView("ChooseDispensariesList", dispensaries)
        End Using
    End Function

    Function GetPrescriptionTypeList(dispensaryIds As List(Of Integer)) As ActionResult
        'Returns a PartialView to list available prescription types for a selected dispensary or group of dispensaries
        '   Called from an AJAX call from the Dispensary Management View
        If IsNothing(dispensaryIds) Then Return Nothing
        Using db As New ApplicationDbContext
            Dim pTypes As IEnumerable(Of PrescriptionType) = db.GetPrescriptionTypeListForDispensaries(dispensaryIds)
            Return PartialView("PrescriptionTypesList", pTypes)
        End Using

    End Function

    ' GET: ClearPrintQueue
    Function ClearPrintQueue() As ActionResult
        ' --- Clear Print Queue Start Point 
        Dim isAdmin As Boolean =
            (From c As Claim In TryCast(User.Identity, ClaimsIdentity).Claims
             Where c.Type = "PRINTERS"
             Select c.Value).FirstOrDefault = "ADMIN"
        If Not isAdmin Then Return New HttpStatusCodeResult(HttpStatusCode.Forbidden)
        Dim returnMsg As String = ""
        Try
            Dim clearPrintQueueSuccess As Boolean = ClearPrintQueue(returnMsg)
            If clearPrintQueueSuccess Then
                Return Json(New With {.success = True, .[error] = ""}, JsonRequestBehavior.AllowGet)
            Else
                Return Json(New With {.success = False, .[error] = returnMsg}, JsonRequestBehavior.AllowGet)
            End If
        Catch ex As Exception
            Return New HttpStatusCodeResult(HttpStatusCode.BadRequest)
        End Try
    End Function
    Private Function ClearPrintQueue(ByRef rtnMessage As String) As Boolean

        ' Use this to clear the Print Queue and restart the print spooler.
        Try

            'Get an Instance of this service
            Using printSpool As New System.ServiceProcess.ServiceController("Spooler")
            ' Stop the Service so that it deletes all the files.
            printSpool.Stop()

            '  Wait for the service to stop
            Do
                printSpool.Refresh()
            Loop Until printSpool.Status = ServiceProcess.ServiceControllerStatus.Stopped

            'Error trapping if there are no elements in the spooler directory.
            Try
                '  Get all files in the spooler directory
                Dim ColSpoolFiles As Object = GetObject("winmgmts:\\.\root\cimv2").ExecQuery("ASSOCIATORS OF {Win32_Directory.Name='C:\Windows\system32\spool\printers'} Where ResultClass = CIM_DataFile")
                For Each objFile In ColSpoolFiles
                    '   Kill files in the Spooler Directory
                    objFile.Delete
                Next
            Catch ex As Exception
                Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
            End Try
            ' Restart the Spooler Service
            printSpool.Start()
            End Using
            Return True
        Catch ex As Exception
            Try
                ErrorSignal.FromCurrentContext.Raise(ex)
            Catch e2 As Exception
                '  Do nothing; leave the original exception intact.
            End Try
            rtnMessage = ex.Message  'Send error back to user
            Return False     'There was an error with this method.
        End Try

    End Function

End Class
End Namespace
