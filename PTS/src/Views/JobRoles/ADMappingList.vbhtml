@ModelType List(Of PTSActiveDirectoryToJobRoleMap)
@Code
    Dim roles = CType(ViewBag.jobroles, SelectList)
    Dim rows = New List(Of PTSActiveDirectoryToJobRoleMap)(Model)
    rows.Add(New PTSActiveDirectoryToJobRoleMap With {.JobRoleID = CInt(roles.Select(Function(r) r.Value).FirstOrDefault()), .Priority = Model.Count + 1, .WardOrDispensaryIds = ""})
End Code
<h3>Active Directory groups</h3>
<table class="table table-condensed">
    <tr><th>AD group</th><th>Priority</th><th>Job role</th><th>Wards or dispensaries</th><th>Default</th><th></th></tr>
    @For Each m In rows
        Dim n = m.PTSActiveDirectoryToJobRoleMapID
        Dim places As IEnumerable(Of SelectListItem) = If(m.DispensaryStaff, ViewBag.dispensaries, ViewBag.wards)
        Dim chosen = m.WardOrDispensaryIds.Split(","c)
        @<tr id="adMap@(n)">
            <td>@Html.Hidden("PTSActiveDirectoryToJobRoleMapID", n) @Html.TextBox("ADPrincipleName", m.ADPrincipleName, New With {.class = "form-control input-sm"})</td>
            <td>@Html.TextBox("Priority", m.Priority, New With {.class = "form-control input-sm", .size = 3})</td>
            <td><select name="JobRoleID" class="form-control input-sm" data-wardlist="#adMap@(n) .adPlaces">
                @For Each r In roles
                    @<option value="@r.Value" selected="@(r.Value = m.JobRoleID.ToString())">@r.Text</option>
                Next
            </select></td>
            <td><select name="WardOrDispensaryIds" multiple class="form-control input-sm adPlaces">
                @For Each p In places
                    @<option value="@p.Value" selected="@(chosen.Contains(p.Value))">@p.Text</option>
                Next
            </select></td>
            <td><select name="DefaultWardOrDispensaryID" class="form-control input-sm adPlaces">
                @For Each p In places
                    @<option value="@p.Value" selected="@(p.Value = m.DefaultWardOrDispensaryID.ToString())">@p.Text</option>
                Next
            </select></td>
            <td>
                @If n = 0 Then
                    @<button type="button" class="btn btn-primary btn-xs" data-url="/JobRoles/AddAD" data-inputs="#adMap0" data-csv="WardOrDispensaryIds" data-then="/JobRoles/EditAD">Add</button>
                Else
                    @<button type="button" class="btn btn-primary btn-xs" data-url="/JobRoles/UpdateAD" data-inputs="#adMap@(n)" data-csv="WardOrDispensaryIds" data-then="/JobRoles/EditAD">Save</button>
                    @<button type="button" class="btn btn-danger btn-xs" data-url="/JobRoles/DeleteAD" data-params='{"mapId":@n}' data-confirm="Remove this group?" data-then="/JobRoles/EditAD">Remove</button>
                End If
            </td>
        </tr>
    Next
</table>
