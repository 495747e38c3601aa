' Holds one uploaded file for a prescription, with its raw bytes, MIME type and stored file name.
' Each row links to its prescription by ID and to the uploading user through PTSUserID and the
' PTSUser navigation. The constructor stamps the upload time.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

Public Class PrescriptionAttachment

    Public Sub New()

        ' The default is the local machine time taken when the object is constructed, not when it
        ' is saved.
        DateAdded = Date.Now

    End Sub

    ''' <summary>
    ''' The database assigns this key on insert, so any value set beforehand is not used.
    ''' </summary>
    <DatabaseGeneratedAttribute(DatabaseGeneratedOption.Identity)>
    Public Property PrescriptionAttachmentID As Integer

    <Required>
    Public Property PrescriptionID As Integer

    <Required>
    <MaxLength(128)>
    Public Property FileName As String

    <MaxLength(128)>
    <Required>
    Public Property PTSUserID As String

    <Required>
    Public Property DateAdded As Date

    <Required>
    Public Property Data As Byte()

    ''' <summary>
    ''' Kept with Data so the bytes can be served back with the right content type.
    ''' </summary>
    <MaxLength(100)>
    <Required>
    Public Property MimeType As String

    Public Overridable Property PTSUser As PTSUser

End Class
