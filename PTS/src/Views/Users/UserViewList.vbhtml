@ModelType List(Of UserView)
@Code
    Dim views = Model.OrderBy(Function(v) v.TabIndex).ToList
End Code
<div class="admin-pick">
    <table class="table table-condensed">
        @For i = 0 To views.Count - 1
            Dim v = views(i)
            @<tr><td><a href="#" data-get="@Url.Action("ShowHomepageTabEditor", "Users", New With {.userId = v.PTSUserID, .tabId = v.HomepageTabID})">@v.UserViewDescription</a>
                    @If v.IsDefault Then @<span class="label label-info">default</span> End If</td>
                <td><input type="hidden" name="userviews[@i].UserViewID" value="@v.UserViewID" /><input name="userviews[@i].TabIndex" value="@v.TabIndex" class="form-control input-sm" size="3" /></td>
                <td class="text-right"><button class="btn btn-xs btn-default" data-post="@Url.Action("MakeUserViewDefault", "Users")" data-args='{"userViewIdToMakeDefault":@v.UserViewID}' data-target="#userViews">make default</button>
                    <button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveUserViewFromUser", "Users")" data-args='{"userViewId":@v.UserViewID}' data-target="#userViews">remove</button></td></tr>
        Next
    </table>
    <button class="btn btn-default btn-sm" data-post="@Url.Action("ReOrderUserViews", "Users")" data-then="none">Save the order</button>
</div>
