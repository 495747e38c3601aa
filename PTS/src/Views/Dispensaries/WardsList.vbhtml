@ModelType List(Of WardDispensary)
<table class="table table-condensed">
    @For Each w In Model
        @<tr><td>@w.Ward.Description @If w.isAutomatedDefault Then @<span class="label label-info">default</span> End If</td>
            <td class="text-right"><button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveWardFromDispensary", "Dispensaries")" data-args='{"dispensaryId":@w.DispensaryID,"wardId":@w.WardID}' data-target="#dispWards">remove</button></td></tr>
    Next
</table>
