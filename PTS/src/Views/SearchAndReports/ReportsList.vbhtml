@ModelType List(Of PTS.PTSReportServer.CatalogItem)
<table class="table table-condensed table-hover">
    @For Each r In Model
        @<tr>
            <td><input type="checkbox" class="report-pick" value="@r.Name" /></td>
            <td><a href="#" class="report-open" data-report="@r.Name">@r.Name</a></td>
            <td>@r.Description</td>
        </tr>
    Next
</table>
@If Model.Count = 0 Then
    @<p class="text-muted">No reports.</p>
End If
