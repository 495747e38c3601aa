@Imports Microsoft.AspNet.Identity
@ModelType HomepageTab
@Code
    Dim filters = If(Model.HomepageTabFilters, New List(Of HomepageTabFilter))
    Dim groups = filters.Select(Function(f) f.FilterGroup).Distinct.OrderBy(Function(g) g).ToList
    Dim nextGroup = If(groups.Any, groups.Max + 1, 1)
    Dim templates = "~/Views/Shared/EditorTemplates/"
End Code
<div data-args='{"tabId":@Model.HomepageTabID,"homepageTabId":@Model.HomepageTabID,"reportType":"@ViewBag.reportType","userId":"@User.Identity.GetUserId"}'>
    <h3>Homepage tab: @Model.Description</h3>
    @Using Html.BeginForm("EditHomepageTab", "Users", FormMethod.Post, New With {.class = "admin-form"})
        @Html.HiddenFor(Function(m) m.HomepageTabID)
        @<div class="form-group">@Html.LabelFor(Function(m) m.Description) @Html.TextBoxFor(Function(m) m.Description, New With {.class = "form-control"})</div>
        @<div class="form-group">@Html.LabelFor(Function(m) m.TabStyle) @Html.EnumDropDownListFor(Function(m) m.TabStyle, New With {.class = "form-control"})</div>
        @<div class="form-group"><label>Reports (multiple reports tabs)</label> @Html.TextBoxFor(Function(m) m.ReportList, New With {.class = "form-control filter-value"})
            <select multiple class="form-control filter-values">
                @For Each r As KeyValuePair(Of String, String) In ViewBag.Reports
                    @<option value="@r.Key">@r.Value</option>
                Next
            </select></div>
        @<div class="form-group">@Html.LabelFor(Function(m) m.RefreshSeconds) @Html.TextBoxFor(Function(m) m.RefreshSeconds, New With {.class = "form-control"})</div>
        @<div class="form-group">@Html.LabelFor(Function(m) m.ShowProgressBar) @Html.EnumDropDownListFor(Function(m) m.ShowProgressBar, New With {.class = "form-control"})</div>
        @For Each f In {"DisplayPrescriptionStatsOnGroupHeader", "DisplayItemStatsOnGroupHeader", "DisplayAverageWaitOnColStatusGroupHeader", "ShowRelatedBatches", "ShowPrescriptionIds"}
            @<div class="checkbox"><label>@Html.CheckBox(f) @Html.DisplayName(f)</label></div>
        Next
        @<h4>Filters <button class="btn btn-link" data-post="@Url.Action("AddHomepageTabFilterGroup")" data-args='{"filtergroupid":@nextGroup,"isSearchAndReports":@(CStr(ViewBag.isSearchAndReports).ToLower)}' data-append="#tabFilterGroups">add a filter group</button></h4>
        @<div id="tabFilterGroups">
            @For Each g In groups
                Dim group = g
                @Html.Partial(templates & "HomepageTabFilterGroup.vbhtml", Nothing, New ViewDataDictionary(ViewData) From {{"FilterGroupId", g}, {"GroupFilters", filters.Where(Function(f) f.FilterGroup = group).ToList}})
            Next
        </div>
        @<h4>Sorts <button class="btn btn-link" data-get="@Url.Action("GetTabFilterChooser", New With {.filterType = "Sort", .reportType = ViewBag.reportType})" data-target="#sortChooser">add a sort</button></h4>
        @<div id="sortChooser"></div>
        @<div id="tabSorts">
            @For Each s In If(Model.HomepageTabSorts, New List(Of HomepageTabSort)).OrderBy(Function(x) x.SortIndex)
                @Html.Partial(templates & "HomepageTabSort.vbhtml", s)
            Next
        </div>
        @<button type="submit" class="btn btn-primary">Save</button>
        @If ViewBag.CanDelete Then
            @<button class="btn btn-danger" data-post="@Url.Action("RemoveHomepageTab", "HomepageTabs")" data-confirm="Delete this tab?" data-then="none">Delete</button>
        End If
    End Using
    <h4>Roles
        <button class="btn btn-link" data-get="@Url.Action("GetUsersToAllocatePicker", "HomepageTabs", New With {.tabId = Model.HomepageTabID, .pickRoles = True})" data-target="#tabChooser">allocate</button>
        <button class="btn btn-link" data-post="@Url.Action("TabUsersList", "HomepageTabs")" data-args='{"pickRoles":true}' data-target="#tabRoles">refresh</button></h4>
    <div id="tabRoles">@Html.Partial("~/Views/HomepageTabs/TabUsersList.vbhtml", ViewBag.TabRoles)</div>
    <h4>Users
        <button class="btn btn-link" data-get="@Url.Action("GetUsersToAllocatePicker", "HomepageTabs", New With {.tabId = Model.HomepageTabID, .pickRoles = False})" data-target="#tabChooser">allocate</button>
        <button class="btn btn-link" data-post="@Url.Action("TabUsersList", "HomepageTabs")" data-args='{"pickRoles":false}' data-target="#tabUsers">refresh</button></h4>
    <div id="tabUsers">@Html.Partial("~/Views/HomepageTabs/TabUsersList.vbhtml", ViewBag.TabUsers)</div>
    <div id="tabChooser"></div>
</div>
