' Exposes the prescription-tracking tables as DbSet properties over private fields and adds query
' helpers for users, patients and attachments on the Identity-based context. The user helpers read
' the inherited Users set and either leave out or select template accounts. Attachment reads are
' untracked and load the uploading user with them. DeletePrescription loads a prescription through
' GetPrescriptionDetails, marks its patients, their drugs, its events and its notes as deleted,
' and then removes the prescription and commits everything in one SaveChanges call.
Imports System.Data.Entity

Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    Private _Patients As DbSet(Of Patient)
    Private _PatientDrugs As DbSet(Of PatientDrug)
    Private _Prescriptions As DbSet(Of Prescription)
    Private _PrescriptionNotes As DbSet(Of PrescriptionNote)
    Private _Events As DbSet(Of [Event])
    Private _PrescriptionChangeAudits As DbSet(Of PrescriptionChangeAudit)
    Private _CostCentres As DbSet(Of CostCentre)
    Private _PrescriptionAttachments As DbSet(Of PrescriptionAttachment)

    Public Function SearchUsersForUser(UserID As String, q As String) As IEnumerable(Of KeyValuePair(Of String, String))

        ' Template accounts are excluded. The match ignores case and covers name or email.
        ' Distinct runs in memory on the resulting id/name pairs (the id opens the user in Users/Edit).
        Return Users.Where(Function(u) (u.Name.ToUpper.Contains(q.ToUpper) Or u.Email.ToUpper.Contains(q.ToUpper)) And (u.IsTemplate = False)).Select(Function(u) New With {u.Id, u.Name}).AsEnumerable.Select(Function(p) New KeyValuePair(Of String, String)(p.Id, p.Name)).Distinct.ToList
    End Function


    Public Function GetNextUserId() As String

        ' The count of non-template users is the first guess at the next number. For example, 41
        ' such users give the first candidate "00042".
        Dim maxid As Integer = Users.Count(Function(u) u.IsTemplate = False)
        Dim nextId As String = ""

        Try
            Do
                ' Right keeps the last five characters, so numbers are zero-padded to five digits
                ' and anything above 99999 loses its leading digits.
                nextId = Right("00000" & (maxid + 1).ToString, 5)
                ' Each pass queries the database and stops at the first candidate no existing user
                ' name already uses.
                If Users.Count(Function(u) u.UserName = nextId) <= 0 Then Exit Do
                maxid = maxid + 1
            Loop

        Catch ex As Exception
            ' Any failure returns an empty string, so callers must check for it before using the
            ' id.
            nextId = ""
        End Try

        Return nextId

    End Function


    Public Function UsersAwaitingRegistrationCount(User As Security.Claims.ClaimsIdentity) As Integer

        ' The count is non-zero only when the registration setting is the exact string "True" and
        ' the caller's USERS claim is "ADMIN".
        If GetAppSetting("ALLOWREG") <> "True" Then Return 0
        If GetUserClaimValue(User, "USERS") <> "ADMIN" Then Return 0

        ' A user counts as awaiting registration when lockout is enabled and the lockout end
        ' equals PasswordDate plus 100 years. DbFunctions.AddYears makes this date arithmetic run
        ' in SQL.
        Return Users.Count(Function(u) u.IsTemplate = False And (u.LockoutEnabled = True And CDate(Data.Entity.DbFunctions.AddYears(u.PasswordDate, 100)) = u.LockoutEndDateUtc.Value))

    End Function

    Public Function GetTemplateUsers() As List(Of PTSUser)

        Try
            ' Claims and UserViews are loaded eagerly. Any failure returns Nothing rather than an
            ' empty list.
            Return Users.Where(Function(u) u.IsTemplate = True).Include(Function(a) a.Claims).Include(Function(b) b.UserViews).OrderBy(Function(x) x.Name).ToList
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


    Public Property Patients() As DbSet(Of Patient)
        Get
            Return _Patients
        End Get
        Set(value As DbSet(Of Patient))
            _Patients = value
        End Set
    End Property

    Public Property PatientDrugs() As DbSet(Of PatientDrug)
        Get
            Return _PatientDrugs
        End Get
        Set(value As DbSet(Of PatientDrug))
            _PatientDrugs = value
        End Set
    End Property

    Public Function GetPatient(patientId As Integer) As Patient

        Try
            ' The prescription and its type are loaded with the patient. Both "not found" and a
            ' query failure give Nothing, so callers cannot tell them apart.
            Return Patients.Where(Function(p) p.PatientID = patientId).Include(Function(a) a.Prescription).Include(Function(b) b.Prescription.PrescriptionType).FirstOrDefault
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Property Prescriptions As DbSet(Of Prescription)
        Get
            Return _Prescriptions
        End Get
        Set(value As DbSet(Of Prescription))
            _Prescriptions = value
        End Set
    End Property

    Public Property PrescriptionNotes As DbSet(Of PrescriptionNote)
        Get
            Return _PrescriptionNotes
        End Get
        Set(value As DbSet(Of PrescriptionNote))
            _PrescriptionNotes = value
        End Set
    End Property

    Public Property Events As DbSet(Of [Event])
        Get
            Return _Events
        End Get
        Set(value As DbSet(Of [Event]))
            _Events = value
        End Set
    End Property

    Public Property PrescriptionChangeAudits As DbSet(Of PrescriptionChangeAudit)
        Get
            Return _PrescriptionChangeAudits
        End Get
        Set(value As DbSet(Of PrescriptionChangeAudit))
            _PrescriptionChangeAudits = value
        End Set
    End Property

    Public Property CostCentres As DbSet(Of CostCentre)
        Get
            Return _CostCentres
        End Get
        Set(value As DbSet(Of CostCentre))
            _CostCentres = value
        End Set
    End Property

    Public Property PrescriptionAttachments As DbSet(Of PrescriptionAttachment)
        Get
            Return _PrescriptionAttachments
        End Get
        Set(value As DbSet(Of PrescriptionAttachment))
            _PrescriptionAttachments = value
        End Set
    End Property

    Public Function GetFilesForPrescription(prescriptionID As Integer) As List(Of PrescriptionAttachment)

        ' AsNoTracking means edits to the returned attachments are not saved by SaveChanges unless
        ' they are attached again.
        Return PrescriptionAttachments.Where(Function(f) f.PrescriptionID = prescriptionID).Include(Function(a) a.PTSUser).AsNoTracking.ToList

    End Function

    Public Function GetFile(prescriptionAttachmentID As Integer) As PrescriptionAttachment

        Return PrescriptionAttachments.Where(Function(f) f.PrescriptionAttachmentID = prescriptionAttachmentID).Include(Function(a) a.PTSUser).AsNoTracking.FirstOrDefault

    End Function


    Public Sub DeletePrescription(presid As Integer)
        Dim pres As Prescription
        Dim errmsg As String = ""

        ' errmsg is filled by the call but never read here. A Nothing result makes the whole
        ' method do nothing.
        pres = GetPrescriptionDetails(presid, errmsg, False)

        If Not IsNothing(pres) Then

            ' The loop walks backwards so the index stays valid if marking an entity deleted drops
            ' it from the navigation collection.
            For idx = pres.Patients.Count - 1 To 0 Step -1

                ' A patient's drugs are marked deleted before the patient itself, so dependants go
                ' with their parent in the same save.
                If pres.Patients(idx).Drugs.Count > 0 Then

                    For idz = pres.Patients(idx).Drugs.Count - 1 To 0 Step -1
                        Dim drug As PatientDrug = pres.Patients(idx).Drugs(idz)
                        Entry(pres.Patients(idx).Drugs(idz)).State = EntityState.Deleted
                    Next
                End If

                Entry(pres.Patients(idx)).State = EntityState.Deleted
            Next

            For idx = pres.Events.Count - 1 To 0 Step -1
                Entry(pres.Events(idx)).State = EntityState.Deleted
            Next

            For idx = pres.PrescriptionNotes.Count - 1 To 0 Step -1
                Entry(pres.PrescriptionNotes(idx)).State = EntityState.Deleted
            Next

            Try
                ' No database change happens until this point, so the removal and all the
                ' deletions marked above commit or fail together.
                Prescriptions.Remove(pres)
                Me.SaveChanges()
            Catch ex As Exception
                ' The exception is rethrown with its original stack.
                Throw
            End Try
        End If

    End Sub

End Class
