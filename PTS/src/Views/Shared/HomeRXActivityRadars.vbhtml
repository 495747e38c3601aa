@ModelType List(Of ActivityRadarChart)
<div class="panel panel-default"><div class="panel-heading">Activities</div><div class="panel-body">
    @For Each c In If(Model, New List(Of ActivityRadarChart))
        @<p><strong>@(If(c.dispensary IsNot Nothing, c.dispensary.Description, ""))</strong></p>
        @<canvas class="pts-chart" data-type="radar" data-labels="@c.Labels" data-datasets="@c.chartJSDatasetString" height="200"></canvas>
    Next
</div></div>
