' Builds data for two dispensary wait-time displays. AvgWaitTodayChart turns per-type integer
' series into hourly chart labels and a Chart.js-style dataset literal, pairing each prescription
' type with the series at the same index. AvgWaitLastHourChart formats a single average wait and
' grades it red, amber or green against the linked prescription type's target and amber settings.
Imports System.Drawing
Imports System.Linq
Imports System.Web
Imports NReco.ImageGenerator
Imports Newtonsoft.Json.Linq

Public Class AvgWaitTodayChart
    Public Property DispensaryId As Integer
    Public ReadOnly Property Labels As String
        Get
            Dim labelItems As List(Of String) = New List(Of String)
            ' Each label is wrapped in double quotes and the list is bracketed, so two labels a
            ' and b give ["a", "b"].
            For Each label As String In LabelsList
                labelItems.Add("""" & label & """")
            Next

            Return "[" & String.Join(", ", labelItems) & "]"
        End Get
    End Property
    Public ReadOnly Property LabelsList As List(Of String)
        Get
            ' Eleven labels come from the display resources in a fixed order, so Labels always
            ' emits them in this sequence.
            Dim labelList As List(Of String) = New List(Of String) From {
                My.Resources.DisplayResources._8to9,
                My.Resources.DisplayResources._9to10,
                My.Resources.DisplayResources._10to11,
                My.Resources.DisplayResources._11to12,
                My.Resources.DisplayResources._12to13,
                My.Resources.DisplayResources._13to14,
                My.Resources.DisplayResources._14to15,
                My.Resources.DisplayResources._15to16,
                My.Resources.DisplayResources._16to17,
                My.Resources.DisplayResources._17to18,
                My.Resources.DisplayResources._18to00
            }
            Return labelList
        End Get
    End Property
    ''' <summary>
    ''' Holds one integer series per prescription type; series t is drawn for prescriptionTypes(t).
    ''' </summary>
    Public Property datasets As New List(Of List(Of Integer))
    Public ReadOnly Property chartJSDatasetString As String
        Get
            Dim datasetString As String = "["
            ' Iterates over prescriptionTypes, so datasets needs at least as many entries or
            ' datasets(t) throws; extra series are ignored.
            For t As Integer = 0 To prescriptionTypes.Count - 1
                Dim type = prescriptionTypes(t)
                Dim dataset = datasets(t)
                ' Colour is stored as hex without a leading '#'; for example "FF0000" yields
                ' rgba(255,0,0, 0.2) for the fills and '#FF0000' for the borders.
                Dim colour As Color = ColorTranslator.FromHtml("#" & type.Colour)
                datasetString &= "{" &
                    "label: '" & HttpUtility.JavaScriptStringEncode(type.Description) & "', " &
                    "fill: false, " &
                    "lineTension: 0.1, " &
                    "backgroundColor: '" & $"rgba({colour.R.ToString()},{colour.G.ToString()},{colour.B.ToString()}, 0.2)" & "', " &
                    "borderColor: '#" & type.Colour & "', " &
                    "borderCapStyle: 'butt', " &
                    "borderDash: []," &
                    " borderDashOffset: 0.0, " &
                    "borderJoinStyle: 'miter', " &
                    "pointBorderColor: '#" & type.Colour & "', " &
                    "pointBackgroundColor: '" & $"rgba({colour.R.ToString()},{colour.G.ToString()},{colour.B.ToString()}, 0.2)" & "', " &
                    "pointBorderWidth: 1, " &
                    "pointHoverRadius: 5, " &
                    "pointHoverBackgroundColor: '" & $"rgba({colour.R.ToString()},{colour.G.ToString()},{colour.B.ToString()}, 0.2)" & "', " &
                    "pointHoverBorderColor: '#" & type.Colour & "', " &
                    "pointHoverBorderWidth: 2, " &
                    "pointRadius: 1, " &
                    "pointHitRadius: 10, " &
                    "data: [" & String.Join(", ", dataset) & "], " &
                    "spanGaps: false" &
                "}, "
            Next
            ' Every object is followed by ", ", so the last separator is cut before closing the
            ' array; with no types the result is just "[]".
            If datasetString.EndsWith(", ") Then
                datasetString = Left(datasetString, Len(datasetString) - 2) & "]"
            Else
                datasetString &= "]"
            End If
            Return datasetString
        End Get
    End Property
    ''' <summary>
    ''' Sets the number and order of objects in chartJSDatasetString.
    ''' </summary>
    Public Property prescriptionTypes As New List(Of PrescriptionType)
    Public Overridable Property dispensary() As Dispensary
End Class
Public Class AvgWaitLastHourChart
    Public Property DispensaryId As Integer
    Public Property PrescriptionTypeId As Integer
    Public Property AvgWaitMins As Integer
    Public Property AvgWaitPrescriptions As Integer
    Public Property PercentOnTarget As Integer
    Public ReadOnly Property FormattedAvgWait As String
        Get
            ' Hours includes whole days, so 75 minutes shows "1h 15m" and 1500 minutes shows "25h
            ' 0m".
            Dim span As TimeSpan = New TimeSpan(0, AvgWaitMins, 0)
            Return String.Format("{0}h {1}m", Math.Truncate(span.TotalHours), span.Minutes)
        End Get
    End Property
    Public ReadOnly Property AvgWaitClass As String
        Get
            Dim classname As String
            ' With no linked prescription type, or an amber method matching neither branch, the
            ' wait shows green.
            If Not IsNothing(prescriptionType) Then
                If prescriptionType.AmberMethod = PrescriptionType.AmberMethodologies.PercentageOfTarget Then
                    ' Percentage method: with a 60-minute target and AmberNumber 75, the amber
                    ' threshold is 45, so 60 or more is red, 46 to 59 amber and 45 or less green;
                    ' the division is floating-point, so fractional thresholds are kept.
                    If AvgWaitMins >= prescriptionType.TargetCompletionMins Then
                        classname = "red"
                    ElseIf AvgWaitMins > prescriptionType.TargetCompletionMins * (prescriptionType.AmberNumber / 100) Then
                        classname = "amber"
                    Else
                        classname = "green"
                    End If
                ElseIf prescriptionType.AmberMethod = PrescriptionType.AmberMethodologies.MinutesUntilTarget Then
                    ' Minutes method uses a strict comparison for red, so waiting exactly the
                    ' target is amber; with target 60 and AmberNumber 10, 51 to 60 is amber and
                    ' above 60 is red.
                    If AvgWaitMins > prescriptionType.TargetCompletionMins Then
                        classname = "red"
                    ElseIf AvgWaitMins > prescriptionType.TargetCompletionMins - prescriptionType.AmberNumber Then
                        classname = "amber"
                    Else
                        classname = "green"
                    End If
                Else
                    classname = "green"
                End If
            Else
                classname = "green"
            End If

            Return classname
        End Get
    End Property
    Public Overridable Property dispensary() As Dispensary
    Public Overridable Property prescriptionType() As PrescriptionType
End Class
