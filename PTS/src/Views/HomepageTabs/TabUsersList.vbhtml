@ModelType List(Of KeyValuePair(Of String, String))
@Code
    Dim roles = Model.Any(Function(k) k.Key.StartsWith("TEMPLATE"))
End Code
<div class="admin-pick">
    @If roles Then
        @<label class="checkbox-inline"><input type="checkbox" name="alsoMakeDefaultForUsers" /> make default also for the role's users</label>
        @<label class="checkbox-inline"><input type="checkbox" name="alsoRemoveFromUsers" /> remove also from the role's users</label>
    End If
    <table class="table table-condensed" data-args='{"tabId":@ViewBag.HomepageTabID,"alsoMakeDefaultForUsers":false,"alsoRemoveFromUsers":false}'>
        @For Each u In Model
            Dim id = u.Key.Split(":"c)(0)
            @<tr><td>@u.Value @If u.Key.EndsWith(":True") Then @<span class="label label-info">default</span> End If</td>
                <td class="text-right"><button class="btn btn-xs btn-default" data-post="@Url.Action("MakeTabDefaultForUser", "HomepageTabs")" data-args='{"userId":"@id"}' data-target="@(If(roles, "#tabRoles", "#tabUsers"))">make default</button>
                    <button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveUserFromTab", "HomepageTabs")" data-args='{"userId":"@id"}' data-target="@(If(roles, "#tabRoles", "#tabUsers"))">remove</button></td></tr>
        Next
    </table>
</div>
