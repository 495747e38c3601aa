' Reads an uploaded tab-separated text file, skips its first line, and passes each later line to
' PatientLookup.ImportOrUpdatePatient, counting the lines it reports as imported. The outcome is
' shown as an alert through ViewBag.Result on the same view.
Imports System.Web.Mvc
Imports PTSPatientLookup

Namespace Controllers
Public Class PatientImportController
    Inherits System.Web.Mvc.Controller

    ' GET: PatientImport
    <Authorize()>
    Function Index() As ActionResult
        Return View()
    End Function

    <Authorize()>
    <HttpPost>
    Public Function Index(file As HttpPostedFileBase) As ActionResult
        ' A missing file gives a warning, but an empty file sets no result message.
        If Not IsNothing(file) Then
            If file.ContentLength > 0 Then
                Try
                    Dim d As String = New System.IO.StreamReader(file.InputStream).ReadToEnd()
                    ' Break into lines 
                    Dim lines() As String = d.Split(vbLf)
                    Dim count As Integer = 0
                    ' Total excludes the first line and a trailing empty line; for example,
                    ' "h\na\nb\n" splits into 4 parts, so total becomes 3 and then 2.
                    Dim total As Integer = lines.Length - 1
                    If total > 0 AndAlso lines(lines.Length - 1).Trim() = "" Then total -= 1
                    For x As Integer = 1 To lines.Length - 1
                        Dim line As String = lines(x)
                        If PatientLookup.ImportOrUpdatePatient(line, vbTab) Then count += 1
                    Next
                    ViewBag.Result = "<div class='alert alert-success' role='alert'>Successfully imported " & count & " / " & total & " records</div>"
                Catch ex As Exception
                    ' An exception stops the loop, and the count of lines imported so far is not
                    ' reported.
                    ViewBag.Result = "<div class='alert alert-danger' role='alert'>Import Error: " & ex.Message & "</div>"
                End Try
            End If
        Else
            ViewBag.Result = "<div class='alert alert-warning' role='alert'>No File Selected!</div>"
        End If
        Return View()
    End Function

End Class
End Namespace
