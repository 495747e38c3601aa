' Entity Framework context over the ASP.NET Identity store for PTSUser, opened on the
' "DefaultConnection" connection string, with lookup helpers for settings, activities and events.
' GetAppSetting answers four keys by checking whether matching rows exist, returning the strings
' "True" or "False"; any other key is read from AppSettings. Both event methods load one event and
' then replace its Prescription with the result of GetMinimalPrescriptionDetails.
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    Public Sub New()
        ' False is passed as the base constructor's second argument, which turns off its Identity
        ' schema check.
        MyBase.New("DefaultConnection", False)
    End Sub

    Public Shared Function Create() As ApplicationDbContext
        ' Each call returns a new context, which the caller owns and must dispose.
        Return New ApplicationDbContext()
    End Function

#Region "Application Settings"
    Public Property AppSettings As DbSet(Of AppSetting)

    Public Function GetAppSetting(ByVal setting As String) As String

        ' These four keys are not stored. Each is worked out from row counts, so with no active
        ' prescription type that records collection, "COLLECTION" gives "False", and with one it
        ' gives "True".
        If setting = "COLLECTION" Then
            If PrescriptionTypes.Where(Function(p) p.Active = True And p.RecordCollection = True).Count < 1 Then
                Return "False"
            Else
                Return "True"
            End If
        ElseIf setting = "DELIVERY" Then
            If PrescriptionTypes.Where(Function(p) p.Active = True And p.RecordDelivery = True).Count < 1 Then
                Return "False"
            Else
                Return "True"
            End If
        ElseIf setting = "BAGS" Then
            If Bags.Select(Function(b) b).Count < 1 Then
                Return "False"
            Else
                Return "True"
            End If
        ElseIf setting = "RESPHARM" Then
            If ResponsiblePharmacists.Select(Function(r) r).Count < 1 Then
                Return "False"
            Else
                Return "True"
            End If

        Else
            Dim returnData As String

            If setting = "CDLICKEY" Then
                ' The stored licence value, or Nothing if no row exists, goes to the helper, and
                ' the helper's result is returned instead of the raw key.
                returnData = PTSHelpers.HasValidCDRegisterLicence(AppSettings.Where(Function(a) a.AppSettingID = "CDLICKEY").Select(Function(a) a.Value).FirstOrDefault)
            Else
                ' An unknown key yields Nothing.
                returnData = AppSettings.Where(Function(s) s.AppSettingID = setting).Select(Function(s) s.Value).FirstOrDefault()
            End If

            Return returnData
        End If

    End Function

    Public Function SearchAppSettingsForUser(ByVal userId As String, ByVal q As String) As IEnumerable(Of KeyValuePair(Of String, String))

        ' Matches on the name or the ID, ignoring case.
        Dim ret = AppSettings.Where(Function(a) a.Name.ToLower.Contains(q.ToLower) Or a.AppSettingID.ToLower.Contains(q.ToLower)).Select(Function(a) New With {a.AppSettingID, a.Name})

        ' AsEnumerable moves the work into memory so the KeyValuePair constructor can run.
        ' Distinct then drops repeated ID and name pairs.
        Return ret.AsEnumerable.Select(Function(v) New KeyValuePair(Of String, String)(v.AppSettingID, v.Name)).Distinct.ToList
    End Function

#End Region

#Region "Activities"
    Public Property Activities As DbSet(Of Activity)

    Public Function GetActivity(ByVal activityId As Integer) As Activity
        ' JobRoles is loaded in the same query. Nothing is returned when no activity has this ID.
        Return Activities.Include(Function(a) a.JobRoles).Where(Function(a) a.ActivityID = activityId).FirstOrDefault
    End Function

#End Region

#Region "Events"
    Public Function GetPreviousEventWithPrescriptionDetails(ByVal userId As String, ByVal eventid As Integer) As [Event]
        Try
            ' Started is sorted descending, so the latest open, non-waiting event with a
            ' lower ID is returned, the one just before eventid.
            Dim ev As [Event] = Events.Where(Function(e) e.PTSUserID = userId And e.EventID < eventid And e.Ended = Nothing And e.IsWaiting = False).OrderByDescending(Function(e) e.Started).FirstOrDefault

            If Not IsNothing(ev) Then
                If Not IsNothing(ev.PrescriptionID) Then
                    ev.Prescription = GetMinimalPrescriptionDetails(ev.PrescriptionID)
                End If
            End If

            Return ev
        Catch ex As Exception
            ' Any exception gives Nothing, the same result as when no event is found.
            Return Nothing
        End Try

    End Function
    Public Function GetEventWithPrescriptionDetails(ByVal eventid As Integer) As [Event]
        Try

            ' The user and the user's dispensaries are loaded eagerly along with the event.
            Dim ev As [Event] = Events.Include(Function(a) a.PTSUser).Include(Function(b) b.PTSUser.UserDispensaries).Where(Function(e) e.EventID = eventid).FirstOrDefault

            If Not IsNothing(ev) Then
                If Not IsNothing(ev.PrescriptionID) Then
                    ev.Prescription = GetMinimalPrescriptionDetails(ev.PrescriptionID)
                End If
            End If

            Return ev
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region

End Class
