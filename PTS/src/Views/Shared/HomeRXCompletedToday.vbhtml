@ModelType List(Of KeyValuePair(Of String, Integer))
<div class="panel panel-default"><div class="panel-heading">Completed today</div>
    <table class="table table-condensed">
        @For Each c In If(Model, New List(Of KeyValuePair(Of String, Integer)))
            @<tr><td>@c.Key</td><td class="text-right"><strong>@c.Value</strong></td></tr>
        Next
    </table>
</div>
