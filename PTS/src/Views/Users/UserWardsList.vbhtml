@ModelType List(Of UserWard)
<table class="table table-condensed">
    @For Each w In Model
        @<tr><td>@w.Ward.Description @If w.IsDefault Then @<span class="label label-info">default</span> End If</td>
            <td class="text-right"><button class="btn btn-xs btn-default" data-post="@Url.Action("DefaultWardForUser", "Users")" data-args='{"wardId":@w.WardID}' data-target="#userWards">make default</button>
                <button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveWardFromUser", "Users")" data-args='{"wardId":@w.WardID}' data-target="#userWards">remove</button></td></tr>
    Next
</table>
