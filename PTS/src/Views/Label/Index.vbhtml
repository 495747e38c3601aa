@ModelType Label
@Code
    ' The label alone, 287 x 144 px: PrintLabels renders this page to an image for the printer.
    Layout = Nothing
    Dim d As Object = Model.AdditionalData
    Dim code As String = Model.DataId
    Dim heading As String = Model.LabelType.ToString()
    Dim lines As New List(Of String)
    If TypeOf d Is Prescription Then
        Dim p As Prescription = d
        code = p.PrescriptionID.ToString()
        heading = p.PrescriptionType.Description & " " & p.formattedTicketNumber
        If Model.LabelType = Label.LabelTypes.PrescriptionTicket Then lines.Add(PTS.My.Resources.DisplayResources.TicketNo & " " & p.formattedTicketNumber)
        If Model.LabelType = Label.LabelTypes.NoteList Then
            lines.AddRange(From pn In p.PrescriptionNotes Where pn.Note.DisplayOnLabel Select pn.Text)
        Else
            For Each pt In If(p.Patients, New List(Of Patient))
                lines.Add(pt.FullName)
                If Model.LabelType = Label.LabelTypes.Address Then
                    lines.Add(pt.Address)
                Else
                    If pt.LocalID <> "" Then lines.Add(ViewBag.LocalId & ": " & pt.LocalID)
                    If pt.NationalID <> "" Then lines.Add(ViewBag.NationalId & ": " & pt.NationalID)
                End If
            Next
        End If
        If p.CurrentWard IsNot Nothing Then lines.Add(p.CurrentWard.Description)
        If Model.AdditionalDataId > 0 AndAlso Model.LabelType = Label.LabelTypes.StoresLabel Then lines.Add("Item " & Model.AdditionalDataId)
    ElseIf TypeOf d Is PTSUser Then
        code = d.UserName
        lines.Add(d.Name)
    ElseIf TypeOf d Is Note Then
        lines.Add(d.Text)
    ElseIf d IsNot Nothing AndAlso d.GetType().GetProperty("Description") IsNot Nothing Then
        lines.Add(d.Description)
    End If
    If ViewBag.Ward IsNot Nothing Then lines.Add(ViewBag.Ward.Description)
End Code
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <title>@heading</title>
    <style>
        body { margin: 0; font-family: Arial, sans-serif; }
        .label { width: 287px; height: 144px; overflow: hidden; position: relative; box-sizing: border-box; padding: 4px; }
        .label .company { font-size: 8px; }
        .label h1 { font-size: 13px; margin: 2px 0; }
        .label p { font-size: 11px; margin: 0; }
        .label.withqr p { margin-right: 94px; }
        .label .qr { position: absolute; right: 4px; top: 22px; }
        .label .code1d { position: absolute; left: 4px; bottom: 4px; }
    </style>
</head>
<body>
    <div class='label @(If(Model.UseQRCode, "withqr", ""))'>
        <div class="company">@ViewBag.Company</div>
        <h1>@heading</h1>
        @For Each l In lines
            @<p>@l</p>
        Next
        @If code <> "" Then
            If Model.UseQRCode Then
                @<img class="qr" src="@Url.Action("GetQRCode", "Label", New With {.code = code, .height = 90, .width = 90})" width="90" height="90" />
            Else
                @<img class="code1d" src="@Url.Action("Get1DCode", "Label", New With {.code = code, .height = 36, .width = 279})" width="279" height="36" />
            End If
        End If
    </div>
</body>
</html>
