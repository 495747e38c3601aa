Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

#Region "Data Properties"

#End Region

#Region "Methods"

    ''' <summary>
    ''' Builds the HTML for a prescription's icon strip: a drug icon, one icon per distinct note
    ''' icon and colour pair, then a fixed completion icon. It reads Patients, their Drugs with
    ''' Drug, and PrescriptionNotes with Note and SignatureUser, so these must already be loaded on
    ''' the prescription.
    ''' </summary>
    Public Function GetPrescriptionIcons(prescription As Prescription) As String
        Dim IconStrings As String = ""
        Dim IconTitles As New List(Of String)
        Dim Icon As String = ""
        Dim IconColour As String = ""


        'drug icon?
        If (From d In prescription.Patients.SelectMany(Function(p) p.Drugs, Function(p, d) New With {.p = p, .d = d}) Where d.d.PatientDrugID <> 0).Count > 0 AndAlso IsNothing(prescription.ParentPrescriptionID) Then
            ' The drug icon is shown only if some patient drug has a non-zero PatientDrugID and
            ' the prescription has no parent. Its icon and colour come from the system note whose
            ' Text matches the enum name.
            Icon = Me.GetSystemNote(SystemNotes.SysDrug).Icon
            IconColour = Me.GetSystemNote(SystemNotes.SysDrug).IconColour

            ' [ICONTITLE] is a placeholder that is filled in once every drug title has been
            ' collected.
            IconStrings = IconStrings & "<i data-toggle='tooltip' Class='fa " & Icon & "' style='color:#" & IconColour & "' title=""[ICONTITLE]"" ></i>&nbsp;"

            For Each d In prescription.Patients.SelectMany(Function(p) p.Drugs, Function(p, pd) pd).ToList
                ' Each drug adds one tooltip entry. For example, 2 doses dispensed gives "2 x ",
                ' then the pluralised dose units, then the drug description.
                IconTitles.Add(d.NoOfDosesDispensed.ToString & " x " & PTSHelpers.GetPlural(d.Drug.DoseUnits.ToString, "doses", -1) & " " & d.Drug.Description)
            Next

            ' Only the drug icon exists at this point, so it is the only placeholder filled.
            IconStrings = IconStrings.Replace("[ICONTITLE]", String.Join(", ", IconTitles))
        End If

        'notes
        If Not IsNothing(prescription.PrescriptionNotes) AndAlso prescription.PrescriptionNotes.Count > 0 Then
            ' Grouping by Icon and IconColour gives one icon for each distinct pair, whatever the
            ' note type. Sorting first puts each group where its earliest recorded note falls.
            For Each n In (From pn In prescription.PrescriptionNotes Order By pn.DateRecorded Group By NoteIcon = pn.Icon, NoteIconColour = pn.IconColour Into g = Group).Select(Function(a) New With {.Icon = a.NoteIcon, .IconColour = a.NoteIconColour})
                ' The list is reused for each group, so clearing it drops the drug titles and the
                ' previous group's titles.
                IconTitles.Clear()

                IconStrings = IconStrings & "<i data-toggle='tooltip' data-html='true' Class='fa " & n.Icon & "' style='color:#" & n.IconColour & "' title=""[ICONTITLE]"" ></i>&nbsp;"

                For Each nn In prescription.PrescriptionNotes.Where(Function(a) a.Icon = n.Icon And a.IconColour = n.IconColour).ToList

                    ' True means the note's text goes into the tooltip, and False skips it.
                    Dim DontInclude As Boolean = True

                    If Not IsNothing(nn.Note) Then
                        'do not include suspension notes if hide on resumption is true and the prescription has been resumed
                        If (nn.Note.NoteType = Note.NoteTypes.Suspension Or nn.Note.NoteType = Note.NoteTypes.ErrorWithSuspension) AndAlso (nn.Note.HideOnResumption And nn.Prescription.Status <> Prescription.PrescriptionStatus.Suspended) Then DontInclude = False

                    Else
                        ' A prescription note with no linked Note is always left out of the
                        ' tooltip.
                        DontInclude = False
                    End If

                    If DontInclude Then
                        Dim noteText As String = nn.Text
                        ' A "|" in the text is replaced by the signer's name. Until a
                        ' SignatureUser is set, the note is left out.
                        If noteText.Contains("|") Then
                            'we have pipes which means we need to put a name in so do not add if we are waiting for the name to be added to to the tooltip
                            If Not IsNothing(nn.SignatureUser) Then
                                noteText = noteText.Replace("|", nn.SignatureUser.Name)
                                IconTitles.Add(noteText)
                            End If
                        Else
                            'no pipes so just add it
                            IconTitles.Add(noteText)
                        End If
                    End If
                Next

                If IconTitles.Count > 0 Then
                    ' Double quotes are escaped because the title attribute is wrapped in double
                    ' quotes.
                    IconStrings = IconStrings.Replace("[ICONTITLE]", String.Join(", ", IconTitles).Replace("""", "&quot;"))
                Else
                    'combination of notes means there is no need to display this icon
                    IconStrings = IconStrings.Replace("<i data-toggle='tooltip' data-html='true' Class='fa " & n.Icon & "' style='color:#" & n.IconColour & "' title=""[ICONTITLE]"" ></i>&nbsp;", "")
                End If
            Next

        End If

        'fixed completion time
        If prescription.FixedCompletionTime Then
            Dim n As Note = Me.GetSystemNote(SystemNotes.SysFixedCompletion)
            ' Both dates are compared as short date strings. On the same day the tooltip shows the
            ' time only, for example "@" becomes "14:30"; on other days " on " and the date are
            ' added.
            If prescription.TargetCompletionTime.ToShortDateString = DateTime.Now.ToShortDateString Then
                IconStrings = IconStrings & "<i data-toggle='tooltip' Class='fa " & n.Icon & "' style='color:#" & n.IconColour & "' title='" & n.AbbreviatedText.Replace("@", prescription.TargetCompletionTime.ToShortTimeString) & "' ></i>&nbsp;"
            Else
                IconStrings = IconStrings & "<i data-toggle='tooltip' Class='fa " & n.Icon & "' style='color:#" & n.IconColour & "' title='" & n.AbbreviatedText.Replace("@", prescription.TargetCompletionTime.ToShortTimeString) & " on " & prescription.TargetCompletionTime.ToShortDateString & "' ></i>&nbsp;"
            End If
        End If

        Return IconStrings
    End Function


#End Region

End Class
