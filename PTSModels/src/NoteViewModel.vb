' View model for a prescription note. Each new instance gets a fresh NoteViewModelID and empty
' strings, and deletion is allowed by default.
Imports System.Web.Mvc

Public Class NoteViewModel
    Public Property NoteViewModelID As Guid = Guid.NewGuid
    Public Property NoteId As Integer

    Public Property Text As String = ""
    Public Property noteDate As Date? = Nothing
    Public Property noteFreeText As String = ""
    ''' <summary>
    ''' AllowHtml lets MVC request validation accept markup in this field.
    ''' </summary>
    <AllowHtmlAttribute()>
    Public Property signatureText As String = ""

    Public Property signatureType As PrescriptionNote.SignatureTypes
    Public Property allowDeletion As Boolean = True

    Public Property DrugDispensedId As String = ""
    Public Property DrugRequestedId As String = ""

    Public Overridable Property Note As Note

End Class
