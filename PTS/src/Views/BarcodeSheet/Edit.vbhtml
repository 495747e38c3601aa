@ModelType BarcodeSheet
@Code
    ViewBag.Title = Model.Description
    If Request.IsAjaxRequest() Then Layout = Nothing
    Dim pages = If(Model.Pages, New List(Of BarcodePage))
End Code
<div data-args='{"barcodeSheetId":@Model.BarcodeSheetID}' data-self="@Url.Action("Edit", "BarcodeSheet")?id=@Model.BarcodeSheetID">
    @Using Html.BeginForm("Edit", "BarcodeSheet", FormMethod.Post, New With {.class = "labels-form"})
        @Html.HiddenFor(Function(m) m.BarcodeSheetID)
        @<div class="form-group form-inline">
            @Html.TextBoxFor(Function(m) m.Description, New With {.class = "form-control", .size = 50})
            <button type="submit" class="btn btn-primary">Save</button>
            <button type="button" class="btn btn-danger" data-post="@Url.Action("Delete", "BarcodeSheet")" data-args='{"id":@Model.BarcodeSheetID}' data-confirm="Delete this barcode sheet?" data-then="">Delete sheet</button>
        </div>
        For i As Integer = 0 To pages.Count - 1
            Dim elements = If(pages(i).PageElements, New List(Of BarcodePageElement))
            @<h4>Page @(i + 1) <button type="button" class="btn btn-link btn-xs" data-post="@Url.Action("DeletePage", "BarcodeSheet")" data-args='{"barcodePageId":@pages(i).BarcodePageID}' data-confirm="Delete this page?">delete page</button></h4>
            @Html.HiddenFor(Function(m) m.Pages(i).BarcodePageID)
            @Html.HiddenFor(Function(m) m.Pages(i).BarcodeSheetID)
            @<div class="barcode-page" style="position:relative;width:795px;height:1123px;border:1px solid #ccc;margin-bottom:8px">
                @For Each e In elements
                    @<div class="@e.TextAlign" style="position:absolute;left:@(e.X)px;top:@(e.Y)px;width:@(e.Width)px;height:@(e.Height)px;z-index:@e.ZIndex;border:@(e.Border)px solid #000;overflow:hidden">
                        @Select Case e.BarcodePageElementType
                            Case BarcodePageElementTypes.Normal
                                @<text><img src="@Url.Action("Get1DCode", "Label", New With {.code = e.BarcodeContent, .height = Math.Max(e.Height - 20, 10), .width = e.Width})" /><div>@e.BarcodeLabel</div></text>
                            Case BarcodePageElementTypes.QR
                                Dim side = Math.Max(Math.Min(e.Width, e.Height - 20), 10)
                                @<text><img src="@Url.Action("GetQRCode", "Label", New With {.code = e.BarcodeContent, .height = side, .width = side})" /><div>@e.BarcodeLabel</div></text>
                            Case BarcodePageElementTypes.Title
                                @<h2 style="margin:0">@e.BarcodeLabel</h2>
                            Case BarcodePageElementTypes.Line
                                @<hr />
                            Case Else
                                @<div>@e.BarcodeLabel</div>
                        End Select
                    </div>
                Next
            </div>
            @<table class="table table-condensed">
                <tr><th>Label</th><th>Content</th><th>X</th><th>Y</th><th>Width</th><th>Height</th><th>Z</th><th>Border</th><th>Align</th><th></th></tr>
                @For j As Integer = 0 To elements.Count - 1
                    @<tr>
                        <td>@Html.HiddenFor(Function(m) m.Pages(i).PageElements(j).BarcodePageElementID)@Html.HiddenFor(Function(m) m.Pages(i).PageElements(j).BarcodePageID)@Html.HiddenFor(Function(m) m.Pages(i).PageElements(j).BarcodePageElementType)@Html.TextBoxFor(Function(m) m.Pages(i).PageElements(j).BarcodeLabel, New With {.class = "form-control input-sm"})</td>
                        <td>@Html.TextBoxFor(Function(m) m.Pages(i).PageElements(j).BarcodeContent, New With {.class = "form-control input-sm"})</td>
                        <td>@Html.TextBoxFor(Function(m) m.Pages(i).PageElements(j).X, New With {.class = "form-control input-sm", .size = 3})</td>
                        <td>@Html.TextBoxFor(Function(m) m.Pages(i).PageElements(j).Y, New With {.class = "form-control input-sm", .size = 3})</td>
                        <td>@Html.TextBoxFor(Function(m) m.Pages(i).PageElements(j).Width, New With {.class = "form-control input-sm", .size = 3})</td>
                        <td>@Html.TextBoxFor(Function(m) m.Pages(i).PageElements(j).Height, New With {.class = "form-control input-sm", .size = 3})</td>
                        <td>@Html.TextBoxFor(Function(m) m.Pages(i).PageElements(j).ZIndex, New With {.class = "form-control input-sm", .size = 2})</td>
                        <td>@Html.TextBoxFor(Function(m) m.Pages(i).PageElements(j).Border, New With {.class = "form-control input-sm", .size = 2})</td>
                        <td>@Html.TextBoxFor(Function(m) m.Pages(i).PageElements(j).TextAlign, New With {.class = "form-control input-sm", .size = 8})</td>
                        <td><button type="button" class="btn btn-link btn-xs" data-post="@Url.Action("DeleteBarcode", "BarcodeSheet")" data-args='{"barcodeId":@elements(j).BarcodePageElementID}'>delete</button></td>
                    </tr>
                Next
            </table>
        Next
    End Using
    <div class="labels-pick form-inline">
        <button class="btn btn-default" data-post="@Url.Action("AddPageToSheet", "BarcodeSheet")">Add page</button>
        <button class="btn btn-default" data-post="@Url.Action("GetTitleChooser", "BarcodeSheet")" data-args='{"typeOfTitle":"Title"}' data-target="#sheetChooser">Add title</button>
        <button class="btn btn-default" data-post="@Url.Action("GetTitleChooser", "BarcodeSheet")" data-args='{"typeOfTitle":"Text"}' data-target="#sheetChooser">Add text</button>
        @Html.DropDownList("whichBarcodes", EnumHelper.GetSelectList(GetType(BarcodeListTypes)), New With {.class = "form-control"})
        <button class="btn btn-default" data-post="@Url.Action("GetBarcodesChooser", "BarcodeSheet")" data-target="#sheetChooser">Add barcodes</button>
    </div>
    <div id="sheetChooser"></div>
</div>
@Section scripts
    <script src="~/Scripts/labels.js"></script>
End Section
