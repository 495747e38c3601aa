@ModelType List(Of AvgWaitLastHourChart)
<div class="panel panel-default"><div class="panel-heading">Average waits in the last hour</div>
    <table class="table table-condensed">
        <tr><th>Dispensary</th><th>Type</th><th>Average wait</th><th>Prescriptions</th><th>On target</th></tr>
        @For Each c In If(Model, New List(Of AvgWaitLastHourChart))
            @<tr><td>@(If(c.dispensary IsNot Nothing, c.dispensary.Description, ""))</td><td>@(If(c.prescriptionType IsNot Nothing, c.prescriptionType.Description, ""))</td>
                <td><span class="@(If(c.AvgWaitClass = "red", "text-danger", If(c.AvgWaitClass = "amber", "text-warning", "text-success")))"><i class="fa fa-circle"></i></span> @c.FormattedAvgWait</td><td>@c.AvgWaitPrescriptions</td><td>@c.PercentOnTarget%</td></tr>
        Next
    </table>
</div>
