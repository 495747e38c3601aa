@ModelType String
<div class="well well-sm">
    <textarea id="noteBuilderText" class="form-control" rows="3">@Model</textarea>
    @For Each m In {"@|date and time", "^|additional text", "||signature", "[DRUGDISPENSED]|drug dispensed", "[DRUGREQUESTED]|drug requested", "[PCQR]|patient check QR code", "[PCQRCOLLECT]|check and collect QR code", "[SQR]|status QR code", "[AVG]|average wait", "~|patient name", "#|ticket number", "[CHANGEREQUIREDDATE]|change required date", "[CHANGEREQUESTEDDATE]|change requested date"}
        Dim marker = m.Substring(0, m.LastIndexOf("|"))
        @<button type="button" class="btn btn-default btn-xs" data-insert="@marker">@m.Substring(m.LastIndexOf("|") + 1)</button>
    Next
    <button type="button" class="btn btn-primary btn-xs" data-copy="#noteBuilderText" data-into="#Text">Use this text</button>
</div>
