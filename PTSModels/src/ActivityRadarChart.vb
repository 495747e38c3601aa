Public Class ActivityRadarChart

    Public Property DispensaryId As Integer

    Public ReadOnly Property Labels As String
        Get
            Dim newLabels As New List(Of String)
            For Each l In LabelsList
                ' Each label is wrapped in double quotes, so labels A and B give ["A", "B"], and
                ' an empty list gives [].
                newLabels.Add("""" & l & """")
            Next
            Return "[" & String.Join(", ", newLabels) & "]"
        End Get
    End Property

    Public Property LabelsList As List(Of String) = New List(Of String)

    Public Property datasets As List(Of List(Of Integer)) = New List(Of List(Of Integer))

    Public ReadOnly Property chartJSDatasetString As String
        Get
            Dim returnVal As String = "["
            For I As Integer = 0 To prescriptionTypes.Count - 1
                Dim pt = prescriptionTypes(I)
                ' Uses the same index as prescriptionTypes, so datasets needs at least as many
                ' entries or this line throws.
                Dim dataset = datasets(I)
                ' Colour is stored without a leading #, so it is prefixed here; FF0000 yields
                ' R=255, G=0, B=0 for the 0.2-alpha rgba fills.
                Dim colour As System.Drawing.Color = System.Drawing.ColorTranslator.FromHtml("#" & pt.Colour)
                returnVal = returnVal & "{label: '" & Web.HttpUtility.JavaScriptStringEncode(pt.Description) & "'," &
                                           "backgroundColor: '" & String.Format("rgba({0},{1},{2}, 0.2)", colour.R.ToString, colour.G.ToString, colour.B.ToString) & "'," &
                                           "borderColor: '#" & pt.Colour & "'," &
                                           "pointBackgroundColor: '" & String.Format("rgba({0},{1},{2}, 0.2)", colour.R.ToString, colour.G.ToString, colour.B.ToString) & "'," &
                                           "pointBorderColor: '#" & pt.Colour & "'," &
                                           "pointHoverBackgroundColor: '" & String.Format("rgba({0},{1},{2}, 0.2)", colour.R.ToString, colour.G.ToString, colour.B.ToString) & "'," &
                                           "pointHoverBorderColor: '#" & pt.Colour & "'," &
                                           "data: [" & String.Join(", ", dataset) &
                                           "]}, "
            Next
            ' Every dataset object ends in ", ", so the last separator is cut before closing; with
            ' no types the string is still "[" and becomes "[]".
            If returnVal.EndsWith(", ") Then
                returnVal = Left(returnVal, Len(returnVal) - 2) & "]"
            Else
                returnVal = returnVal & "]"
            End If
            Return returnVal
        End Get
    End Property

    Public Property prescriptionTypes As List(Of PrescriptionType) = New List(Of PrescriptionType)

    Public Overridable Property dispensary As Dispensary
End Class
