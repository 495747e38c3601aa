@ModelType List(Of ResponsiblePharmacist)
<div class="panel panel-default"><div class="panel-heading">Responsible pharmacists</div>
    <table class="table table-condensed">
        @For Each r In If(Model, New List(Of ResponsiblePharmacist))
            @<tr><td>@(If(r.Dispensary IsNot Nothing, r.Dispensary.Description, ""))</td>
                <td>@(If(r.PTSUser IsNot Nothing, r.PTSUser.Name & " (" & r.PTSUser.ProfRegNo & ")", "None"))</td>
                <td>@(If(r.PTSUser IsNot Nothing, r.Started.ToString("HH:mm"), ""))</td>
                <td><button class="btn btn-xs btn-default" data-action="chooseRP" data-dispensary="@r.DispensaryID">Change</button>
                    @If r.PTSUser IsNot Nothing Then
                        @<button class="btn btn-xs btn-default" data-action="endRP" data-dispensary="@r.DispensaryID" data-barcode="@r.PTSUser.UserName">End</button>
                    End If
                </td></tr>
        Next
    </table>
    <div id="rpChooser"></div>
</div>
