Imports System.Web.Mvc

Public Class SimpleNoteAPI
    Public Property SimpleNoteAPIID As Integer
    Public Property Icon As String
    Public Property IconColour As String
    <AllowHtml>
    Public ReadOnly Property IconHTML As String
        Get
            ' IconColour should be hex digits without "#". Icon "fa-pills" and colour "FF0000"
            ' give "<i class='fas fa-lg fa-pills' style='color:#FF0000'></i>".
            Return "<i class='fas fa-lg " & Icon & "' style='color:#" & IconColour & "'></i>"
        End Get
    End Property
    Public Property DisplayOnLabel As Boolean = True 'If False, only display on screen (not ticket or label). Used to add 2nd line to PF label.
    Public Property DisplayOnTicket As Boolean = False 'If False, only display on label (not screen or ticket). Used to add a detailed note on the ticket.
    Public Property FlagPatient As Note.PatientFlagTypes = Note.PatientFlagTypes.None 'Type of flag placed on the patients records which display in the patient search.
    Public Property AbbreviatedText As String 'Shortened version of the text for display on labels.
    Private _text As String = "" 'Underlying variable for text (use function below to access text, as this replaces any symbols with the signature text where needed).
    ''' <summary>
    ''' Every "|" is swapped for Signature on each read. If Signature is empty or Nothing, the pipes
    ''' stay as typed.
    ''' </summary>
    Public Property Text As String 'Longer version of the text for display on screen or full print.
        Get
            ' "Checked by |" with Signature "AB" reads back as "Checked by AB". Writing that value
            ' back stores the signature permanently.
            If Signature <> "" Then
                Return _text.Replace("|", Signature)
            Else
                Return _text
            End If
        End Get
        Set(value As String)
            _text = value
        End Set
    End Property
    Public Property Signature As String = ""
    Public Property RecordedBy As String = ""
    Public Property NoteType As Note.NoteTypes = Note.NoteTypes.System
    ''' <summary>
    ''' Set to local time when the object is created, not when it is saved.
    ''' </summary>
    Public Property DateRecorded As DateTime = DateTime.Now
End Class
