Imports System.ComponentModel.DataAnnotations
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports Microsoft.AspNet.Identity
Imports PTSModels

Namespace Controllers

    ''' <summary>
    ''' Helpers the controllers share.
    ''' </summary>
    Public Module PTSShared

        ''' <summary>
        ''' The client's address, as a proxy in front of the site reports it, else the connection's.
        ''' </summary>
        Public Function GetIPAddress() As String
            Dim request = HttpContext.Current?.Request
            If request Is Nothing Then Return ""
            Dim forwarded = request.ServerVariables("HTTP_X_FORWARDED_FOR")
            Return If(String.IsNullOrEmpty(forwarded), request.UserHostAddress, forwarded.Split(","c)(0).Trim)
        End Function

        Public Function checkInternetConnection() As Boolean
            Return Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable()
        End Function

        Public Function CanBeBagged(prescription As Prescription) As Boolean
            Dim response = New EventsController().CanPrescriptionBeBagged(prescription, False)
            Return response IsNot Nothing AndAlso Not response.WasError
        End Function

        ''' <summary>
        ''' Adds an audit row to the stored prescription for each of its own fields that the edited copy changes.
        ''' </summary>
        Public Sub LogPrescriptionChanges(userId As String, oldPrescription As Prescription, newPrescription As Prescription)
            LogChanges(userId, oldPrescription, "Prescription", oldPrescription.PrescriptionID, oldPrescription, newPrescription)
        End Sub

        Public Sub LogPatientChanges(oldPatient As Patient, newPatient As Patient, userId As String, prescription As Prescription)
            If oldPatient IsNot Nothing Then LogChanges(userId, prescription, "Patient", oldPatient.PatientID, oldPatient, newPatient)
        End Sub

        Private Sub LogChanges(userId As String, prescription As Prescription, entity As String, entityId As Integer, oldValues As Object, newValues As Object)
            For Each p In newValues.GetType().GetProperties()
                If Not p.CanWrite OrElse Not (p.PropertyType.IsValueType OrElse p.PropertyType Is GetType(String)) Then Continue For
                Dim oldValue = p.GetValue(oldValues), newValue = p.GetValue(newValues)
                If Not Equals(oldValue, newValue) Then
                    prescription.PrescriptionChangeAudits.Add(New PrescriptionChangeAudit With {.PrescriptionID = prescription.PrescriptionID, .UserID = userId,
                        .TypeOfChange = PrescriptionChangeAudit.ChangeTypes.Amendment, .EntityChanged = entity, .EntityID = entityId, .FieldChanged = p.Name,
                        .OldValue = Left(CStr(oldValue), 1000), .NewValue = Left(CStr(newValue), 1000)})
                End If
            Next
        End Sub

        ''' <summary>
        ''' The dispensary's automated default printer for the prescription type, 0 when there is none.
        ''' </summary>
        Public Function GetAutomatedDefaultPrinterId(dispensaryId As Integer, prescriptionTypeId As Integer, userId As String, labelStyle As PrescriptionType.LabelStyles) As Integer
            Return PTSHelpers.GetAutomatedDefaultPrinterId(dispensaryId, prescriptionTypeId)
        End Function

        ''' <summary>
        ''' The enum value's Display name, else its name with spaces between the words.
        ''' </summary>
        <Extension>
        Public Function GetDisplayName(enumValue As [Enum]) As String
            Dim display = enumValue.GetType().GetMember(enumValue.ToString()).FirstOrDefault()?.GetCustomAttribute(Of DisplayAttribute)()
            Return If(display?.GetName(), PTSHelpers.CamelCaseConverter(enumValue.ToString()))
        End Function

        ''' <summary>
        ''' True when the user name and password match a user.
        ''' </summary>
        Public Function checkUser(username As String, password As String) As Boolean
            Using db As New ApplicationDbContext
                Dim hash = db.Users.Where(Function(u) u.UserName = username).Select(Function(u) u.PasswordHash).FirstOrDefault()
                Return hash IsNot Nothing AndAlso New PasswordHasher().VerifyHashedPassword(hash, password) <> PasswordVerificationResult.Failed
            End Using
        End Function

    End Module

End Namespace
