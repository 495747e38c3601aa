@ModelType IEnumerable(Of Ward)
<ul class="list-unstyled">
    @For Each w In Model
        @<li data-wardid="@w.WardID">@w.Description</li>
    Next
</ul>
