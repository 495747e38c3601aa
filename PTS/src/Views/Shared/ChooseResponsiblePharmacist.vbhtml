@ModelType List(Of PTSUser)
<div class="list-group">
    @For Each u In If(Model, New List(Of PTSUser))
        @<a href="#" class="list-group-item" data-action="setRP" data-barcode="@u.UserName">@u.Name <span class="text-muted">@u.ProfRegNo</span></a>
    Next
</div>
