@ModelType List(Of AvgWaitTodayChart)
<div class="panel panel-default"><div class="panel-heading">Average waits today</div><div class="panel-body">
    @For Each c In If(Model, New List(Of AvgWaitTodayChart))
        @<p><strong>@(If(c.dispensary IsNot Nothing, c.dispensary.Description, ""))</strong></p>
        @<canvas class="pts-chart" data-type="line" data-labels="@c.Labels" data-datasets="@c.chartJSDatasetString" height="150"></canvas>
    Next
</div></div>
