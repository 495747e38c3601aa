@ModelType ICollection(Of Microsoft.AspNet.Identity.EntityFramework.IdentityUserLogin)
<table class="table table-condensed">
    @For Each l In Model
        @<tr><td>@l.LoginProvider</td><td>@l.ProviderKey</td>
            <td class="text-right"><button class="btn btn-xs btn-danger" data-post="@Url.Action("RemoveLoginFromUser", "Users")" data-args='{"sid":"@l.ProviderKey"}' data-target="#userLogins">remove</button></td></tr>
    Next
</table>
