<form id="saveAsTabForm">
    <div class="modal-header"><h4 class="modal-title">Save as homepage tab</h4></div>
    <div class="modal-body">
        <div class="form-group"><label for="Description">Description</label><input class="form-control" id="Description" name="Description" required /></div>
        <div class="form-group"><label for="RefreshSeconds">Refresh every (seconds)</label><input class="form-control" type="number" id="RefreshSeconds" name="RefreshSeconds" value="300" min="0" /></div>
        <p class="text-danger" id="saveAsTabResult"></p>
    </div>
    <div class="modal-footer">
        <button type="button" class="btn btn-default" data-dismiss="modal">Cancel</button>
        <button type="submit" class="btn btn-primary">Save</button>
    </div>
</form>
