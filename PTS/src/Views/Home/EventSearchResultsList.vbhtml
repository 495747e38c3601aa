@ModelType IEnumerable(Of EventSearchResult)
@If ViewBag.Filters IsNot Nothing Then
    @<p class="small text-muted">@Html.Raw(ViewBag.Filters)</p>
End If
<table class="table table-condensed">
    <tr><th>User</th><th>Activities</th><th>Time (hh:mm)</th></tr>
    @For Each e In If(Model, Enumerable.Empty(Of EventSearchResult)())
        @<tr><td>@e.PTSUserName</td><td>@e.NoOfActivities</td><td>@e.TotalHHMMDuration</td></tr>
    Next
</table>
