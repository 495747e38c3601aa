@ModelType IEnumerable(Of SimplePrescriptionAPI)
@* The prescriptions of a homepage tab, shared by the TabStyle partials LoadPrescriptions returns. *@
@If ViewBag.Filters IsNot Nothing Then
    @<p class="small text-muted">@Html.Raw(ViewBag.Filters)</p>
End If
@If Model Is Nothing Then
    @<p class="text-muted" data-nodeloading="@ViewBag.UserViewID"><i class="fa fa-spinner fa-spin"></i> Loading...</p>
ElseIf Not Model.Any Then
    @<p class="text-muted">No prescriptions to show.</p>
Else
    Dim headed = Model.Any(Function(x) x.TypeDescription = "*Header1*"), lastGroup = ""
    @<div class="list-group">
        @For Each p In Model
            If Not headed AndAlso p.GroupHeader <> "" AndAlso p.GroupHeader <> lastGroup Then
                lastGroup = p.GroupHeader
                @<div class="list-group-item active"><strong>@p.GroupHeader</strong></div>
            End If
            @Html.Partial("~/Views/Shared/DisplayTemplates/SimplePrescriptionAPI.vbhtml", p)
        Next
    </div>
    If ViewBag.pagecount > 1 Then
        @<ul class="pagination pagination-sm">
            @For i = 1 To CInt(ViewBag.pagecount)
                @<li class="@(If(i = ViewBag.page, "active", ""))"><a href="#" data-page="@i">@i</a></li>
            Next
        </ul>
    End If
End If
