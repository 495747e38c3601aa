@* The reports of ViewBag.reportList (comma separated), each rendered from ViewBag.reportsrc with {REPORT} replaced by its name. *@
@For Each r In CStr(If(ViewBag.reportList, "")).Split(","c).Where(Function(n) n <> "")
    @<h4>@r</h4>
    @<iframe src="@CStr(ViewBag.reportsrc).Replace("{REPORT}", Uri.EscapeDataString(r))" style="width:100%;height:500px;border:0"></iframe>
Next
