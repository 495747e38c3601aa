@ModelType HomepageTabFilter
@Code
    Dim i = Guid.NewGuid.ToString("N")
    Dim p = "HomepageTabFilters[" & i & "]."
    Dim list As Object = Nothing
    Select Case Model.FieldToFilter
        Case "DispensaryId", "DispensaryID", "PTSUserDispensaryId" : list = ViewBag.Dispensaries
        Case "CurrentWardId", "OriginatingWardId", "WardId", "WardID" : list = ViewBag.Wards
        Case "CurrentWardGroupId" : list = ViewBag.WardGroups
        Case "PrescriptionTypeId" : list = ViewBag.PresTypes
        Case "PrinterId" : list = ViewBag.Printers
        Case "ActivityId" : list = ViewBag.Activities
        Case "PTSUserJobRoleId" : list = ViewBag.JobRoles
        Case "StartedBy", "CompletedBy", "CollectedBy", "DeliveredBy", "CancelledBy", "PTSUserId", "InstigatorID", "WitnessID" : list = ViewBag.Users
        Case "ErrorId" : list = ViewBag.ErrorNotes
        Case "SuspensionId" : list = ViewBag.SuspendNotes
        Case "CancellationId" : list = ViewBag.CancelNotes
        Case "SystemNoteId" : list = ViewBag.SystemNotes
        Case "NoteId" : list = ViewBag.OtherNotes
        Case "CollectionId" : list = ViewBag.CollectionNotes
        Case "DeliveryId" : list = ViewBag.DeliveryNotes
        Case "TransactionType" : list = ViewBag.TransactionTypes
    End Select
    Dim items As IEnumerable(Of SelectListItem) = Nothing
    If TypeOf list Is IEnumerable(Of SelectListItem) Then
        items = list
    ElseIf list IsNot Nothing Then
        items = New SelectList(DirectCast(list, System.Collections.IEnumerable), "Key", "Value")
    End If
    Dim values = If(Model.Values, "").Split(","c)
End Code
<div class="form-inline admin-item">
    <input type="hidden" name="HomepageTabFilters.Index" value="@i" />
    <input type="hidden" name="@(p)HomepageTabFilterID" value="@Model.HomepageTabFilterID" />
    <input type="hidden" name="@(p)HomepageTabID" value="@Model.HomepageTabID" />
    <input type="hidden" name="@(p)TableToFilter" value="@Model.TableToFilter" />
    <input type="hidden" name="@(p)FieldToFilter" value="@Model.FieldToFilter" />
    <input type="hidden" name="@(p)FilterGroup" value="@Model.FilterGroup" />
    <strong>@Model.FieldToFilter</strong>
    <label class="checkbox-inline"><input type="checkbox" name="@(p)Exclude" value="true" @(If(Model.Exclude, "checked", "")) /> exclude</label>
    <input name="@(p)Values" value="@Model.Values" class="form-control input-sm filter-value" data-unique="@i" />
    @If items IsNot Nothing Then
        @<select multiple class="form-control input-sm filter-values">
            @For Each o In items
                @<option value="@o.Value" @(If(values.Contains(o.Value), "selected", ""))>@o.Text</option>
            Next
        </select>
    End If
    @If Model.FieldToFilter = "BagId" Then
        @<span id="bags@(i)">@Html.Action("GetBagFiltersFromIds", "Bags", New With {.BagIds = If(Model.Values, ""), .UniqueID = i})</span>
        @<input class="form-control input-sm bag-search" placeholder="Find a bag" data-unique="@i" />
    End If
    <button type="button" class="btn btn-xs btn-danger" onclick="$(this).closest('.admin-item').remove()">remove</button>
</div>
