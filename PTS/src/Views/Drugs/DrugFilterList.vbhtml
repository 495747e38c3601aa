@ModelType List(Of DrugFilter)
<ul class="list-unstyled" id="drugFilters@(ViewBag.UniqueID)">
    @For Each f In If(Model, New List(Of DrugFilter)).Where(Function(d) d IsNot Nothing)
        @<li data-drugid="@f.DrugID">@f.DrugDescription</li>
    Next
</ul>
