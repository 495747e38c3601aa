Imports NHapi.Base.Model
Imports NHapi.Base.Util

''' <summary>
''' Builds the outgoing HL7 v2 messages: the QBP^Q21 patient query of the patient lookup and the
''' OMG^O19 order message sent to HL7 receivers when a prescription's activity or status changes.
''' </summary>
Public Module HL7Models

    ''' <summary>
    ''' A patient demographics query for one patient ID of the given identifier type code.
    ''' </summary>
    Public Function CreateMessage(messageType As String, sendingApp As String, patientId As String, idTypeCode As String, version As String) As IMessage
        Dim msg As New NHapi.Model.V24.Message.QBP_Q21
        Dim t As New Terser(msg)
        SetHeader(t, sendingApp, "")
        t.Set("QPD-1-1", "Q21")
        t.Set("QPD-1-2", "Get Person Demographics")
        t.Set("QPD-2", Guid.NewGuid.ToString("N"))
        t.Set("QPD-3-1", patientId)
        t.Set("QPD-3-5", idTypeCode)
        t.Set("RCP-1", "I")
        Return msg
    End Function

    ''' <summary>
    ''' An order message for the patient at patientIndex of the prescription, with the prescription as
    ''' the order and the event's activity, when given, as the order's current step.
    ''' </summary>
    Public Function CreateMessage(messageType As String, P As Prescription, receivingApp As String, patientIndex As Integer, Optional e As [Event] = Nothing) As IMessage
        Dim msg As New NHapi.Model.V27.Message.OMG_O19
        Dim t As New Terser(msg)
        Dim patient = P.Patients(patientIndex)
        SetHeader(t, "PTS", receivingApp)
        t.Set("PID-3(0)-1", patient.LocalID)
        t.Set("PID-3(0)-5", "LOCAL")
        t.Set("PID-3(1)-1", patient.NationalID)
        t.Set("PID-3(1)-5", "NATIONAL")
        t.Set("PID-5-1-1", patient.FamilyName)
        t.Set("PID-5-2", patient.Forename)
        If patient.DOB.HasValue Then t.Set("PID-7", patient.DOB.Value.ToString("yyyyMMdd"))
        t.Set("PID-8", Left(patient.Gender.ToString, 1))
        t.Set("/ORDER(0)/ORC-1", "SC")
        t.Set("/ORDER(0)/ORC-2", P.PrescriptionID.ToString)
        t.Set("/ORDER(0)/ORC-5", P.Status.ToString)
        t.Set("/ORDER(0)/ORC-9", Date.Now.ToString("yyyyMMddHHmmss"))
        t.Set("/ORDER(0)/OBSERVATION_REQUEST/OBR-2", P.PrescriptionID.ToString)
        t.Set("/ORDER(0)/OBSERVATION_REQUEST/OBR-4-1", P.PrescriptionTypeId.ToString)
        t.Set("/ORDER(0)/OBSERVATION_REQUEST/OBR-4-2", P.PrescriptionType?.Description)
        If e IsNot Nothing Then
            t.Set("/ORDER(0)/OBSERVATION_REQUEST/OBR-7", e.Started.ToString("yyyyMMddHHmmss"))
            t.Set("/ORDER(0)/OBSERVATION_REQUEST/OBR-25", If(e.IsWaiting, "WAITING", "IN PROGRESS"))
            t.Set("/ORDER(0)/OBSERVATION_REQUEST/OBR-44-2", e.Activity?.Description)
        End If
        Return msg
    End Function

    Private Sub SetHeader(t As Terser, sendingApp As String, receivingApp As String)
        t.Set("MSH-3-1", sendingApp)
        t.Set("MSH-5-1", receivingApp)
        t.Set("MSH-7", Date.Now.ToString("yyyyMMddHHmmss"))
        t.Set("MSH-10", Guid.NewGuid.ToString("N").Substring(0, 20))
        t.Set("MSH-11-1", "P")
    End Sub

End Module
