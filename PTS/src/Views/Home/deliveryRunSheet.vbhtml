@ModelType System.Data.DataSet
@Code
    Layout = Nothing
End Code
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>Delivery run sheet</title>@Styles.Render("~/Content/css")</head>
<body onload="window.print()">
    <div class="container-fluid">
        <h3>@ViewBag.organisation <small>Delivery run sheet, @Date.Now</small></h3>
        @For Each t As System.Data.DataTable In If(Model IsNot Nothing, Model.Tables, New System.Data.DataSet().Tables)
            @<table class="table table-bordered table-condensed">
                <tr>
                    @For Each c As System.Data.DataColumn In t.Columns
                        @<th>@c.ColumnName</th>
                    Next
                    <th>Signature</th>
                </tr>
                @For Each r As System.Data.DataRow In t.Rows
                    @<tr>
                        @For Each v In r.ItemArray
                            @<td>@v</td>
                        Next
                        <td style="width:20%"></td>
                    </tr>
                Next
            </table>
        Next
    </div>
</body>
</html>
