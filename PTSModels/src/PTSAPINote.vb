' Holds the data for a single note: the user barcode, the target id and type, several optional
' dates, free text and signature fields. It also has a link to a Note object that JSON
' serialization skips.
Imports System.ComponentModel.DataAnnotations
Imports System.Web.Mvc
Imports Newtonsoft.Json

Public Class PTSAPINote
    ''' <summary>
    ''' Each new instance gets a fresh random Guid unless a caller or deserializer overwrites it.
    ''' </summary>
    Public Property PTSAPINoteID As Guid = Guid.NewGuid
    Public Property userBarcode As String 'User or Group with Sig
    Public Property NoteId As Integer
    Public Property Text As String = ""
    Public Property targetId As Integer? 'Patient or drug ID
    Public Property targetType As TargetTypes
    Public Property dateRecorded As DateTime? = Nothing
    Public Property DrugDispensedId As String = ""
    Public Property DrugRequestedId As String = ""
    Public Property noteDate As DateTime? = Nothing
    Public Property requiredNoteDate As DateTime? = Nothing
    Public Property requestedNoteDate As DateTime? = Nothing
    Public Property noteFreeText As String = ""
    ''' <summary>
    ''' AllowHtml lets MVC model binding accept markup here without request validation rejecting the
    ''' post.
    ''' </summary>
    <AllowHtml>
    Public Property signatureText As String = ""
    Public Property signatureType As PrescriptionNote.SignatureTypes
    <MaxLength(128)>
    Public Property signaturePTSUserID As String
    ''' <summary>
    ''' JsonIgnore keeps the linked Note out of serialized JSON output.
    ''' </summary>
    <JsonIgnore>
    Public Overridable Property Note As Note
End Class
