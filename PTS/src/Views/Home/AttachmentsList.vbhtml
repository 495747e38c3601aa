@ModelType List(Of PrescriptionAttachment)
<ul class="list-unstyled">
    @For Each a In If(Model, New List(Of PrescriptionAttachment))
        @<li><a href="@Url.Action("LoadFile", "Home", New With {.PrescriptionAttachmentID = a.PrescriptionAttachmentID})" target="_blank"><i class="fa fa-paperclip"></i> @a.FileName</a>
            <span class="text-muted small">@a.DateAdded @(If(a.PTSUser IsNot Nothing, a.PTSUser.Name, ""))</span>
            @If ViewBag.CanDeleteAttachments = True Then
                @<a href="#" class="text-danger" data-action="deleteFile" data-file="@a.PrescriptionAttachmentID" title="Delete"><i class="fa fa-times"></i></a>
            End If
        </li>
    Next
</ul>
