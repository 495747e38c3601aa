@Imports Microsoft.AspNet.Identity
@ModelType IEnumerable(Of HomepageTab)
<h3>Homepage tabs</h3>
<div class="list-group">
    @For Each t In Model
        @<a href="#" class="list-group-item" data-get="@Url.Action("ShowHomepageTabEditor", "Users", New With {.userId = User.Identity.GetUserId, .tabId = t.HomepageTabID})">@t.Description</a>
    Next
</div>
