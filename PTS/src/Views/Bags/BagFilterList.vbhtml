@ModelType List(Of BagFilter)
@For Each b In If(Model, New List(Of BagFilter))
    @<label class="checkbox-inline"><input type="checkbox" class="bag-filter" value="@b.BagID" checked data-unique="@ViewBag.UniqueID" /> @b.BagDescription</label>
Next
