Imports PTSModels

Partial Public Class EventsController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' Sends the HL7 order message for the prescription's new activity.
    ''' </summary>
    Private Sub HL7Alert(P As Prescription)
        ProcessHL7Message(P, P.Events?.OrderBy(Function(e) e.Started).LastOrDefault)
    End Sub

    Private Sub SendHL7ActivityChangeMessage(e As [Event])
        Using db As New ApplicationDbContext
            ProcessHL7Message(db.GetPrescriptionDetails(e.PrescriptionID.GetValueOrDefault, "", False), e)
        End Using
    End Sub

    Private Sub HL7StatusChange(P As Prescription)
        ProcessHL7Message(P)
    End Sub

    Private Sub Renrario(P As Prescription)
        ProcessRenrario(P)
    End Sub

    ''' <summary>
    ''' The number of events recorded against the prescription.
    ''' </summary>
    Private Function UpdateEventCount(P As Prescription) As Integer
        Using db As New ApplicationDbContext
            Return db.Events.Count(Function(e) e.PrescriptionID = P.PrescriptionID)
        End Using
    End Function

    ''' <summary>
    ''' The user the alert is sent in the name of: the signed-in user, else PTS itself.
    ''' </summary>
    Private Function DefaultPTSuser() As String
        Return If(User?.Identity?.Name, "PTS")
    End Function

    ''' <summary>
    ''' Writes a recorded activity to the site's trace, for the pharmacy's monitoring.
    ''' </summary>
    Private Sub SendPPMAlert(eventCount As Integer?, userName As String, dispensary As String, location As String, defaultLocation As String, prescriptionType As String, prescriptionId As Integer?, prescriptionEvents As Integer?, lastActivity As String)
        Trace.TraceInformation("PPM: {0} at {1} ({2}, default {3}) by {4}: prescription {5} {6}, event {7} of {8}", lastActivity, dispensary, location, defaultLocation, userName, prescriptionId, prescriptionType, eventCount, prescriptionEvents)
    End Sub

End Class
