<div class="row">
    <div class="form-group col-sm-6"><label>Recorded by</label>
        <input class="form-control" data-ws-search="@Url.Action("UserSearch")" data-ws-values="INSTIGATE,BOTH,SELF" data-ws-target="#wsInstigator" placeholder="Search by name" />
        <select class="form-control" id="wsInstigator" name="InstigatorID"></select>
        <input class="form-control" type="password" name="userPassword" placeholder="Password" />
        <span class="help-block ws-self"></span></div>
    <div class="form-group col-sm-6"><label>Witnessed by</label>
        <input class="form-control" data-ws-search="@Url.Action("UserSearch")" data-ws-values="WITNESS,BOTH,SELF" data-ws-target="#wsWitness" placeholder="Search by name" />
        <select class="form-control" id="wsWitness" name="WitnessID"><option value=""></option></select>
        <input class="form-control" type="password" name="witnessPassword" placeholder="Password" /></div>
</div>
<div class="form-group"><label>Notes</label><textarea class="form-control" name="ReasonNotes" rows="2"></textarea></div>
<p class="ws-message text-danger"></p>
