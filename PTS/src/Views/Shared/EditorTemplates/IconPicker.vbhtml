@ModelType Note
<div class="well well-sm">
    @For Each i As String In ViewBag.Icons
        @<label class="radio-inline"><input type="radio" name="iconChoice" value="@i" data-set="#Icon" checked="@(i = ViewBag.Icon)" /> <i class="fa fa-lg @i"></i></label>
    Next
    <hr />
    @For Each c As String In ViewBag.IconColours
        @<label class="radio-inline"><input type="radio" name="iconColourChoice" value="@c" data-set="#IconColour" checked="@(c = ViewBag.IconColour)" /> <i class="fa fa-lg fa-square" style="color:#@c"></i></label>
    Next
</div>
