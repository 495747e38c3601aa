@Imports Microsoft.AspNet.Identity
<!DOCTYPE html>
<html>
<head>
    <meta charset="utf-8" />
    <meta name="viewport" content="width=device-width, initial-scale=1.0">
    <title>@ViewBag.Title - @PTS.My.Resources.DisplayResources.AppTitle</title>
    @Styles.Render("~/Content/css", "~/Content/fontawesome")
    @Scripts.Render("~/bundles/jquery", "~/bundles/bootstrap")
</head>
<body>
    <nav class="navbar navbar-inverse navbar-static-top">
        <div class="container-fluid">
            <a class="navbar-brand" href="@Url.Action("Index", "Home")">@PTS.My.Resources.DisplayResources.AppLongTitle</a>
            @If Request.IsAuthenticated Then
                @<ul class="nav navbar-nav">
                    <li><a href="@Url.Action("Index", "Home")">Home</a></li>
                    <li><a href="@Url.Action("Index", "BookingIn")">Booking in</a></li>
                    <li><a href="#" id="actionsMenuToggle" data-toggle="collapse" data-target="#actionsMenu">Actions</a></li>
                </ul>
                @Using Html.BeginForm("LogOff", "Account", FormMethod.Post, New With {.id = "logoutForm", .class = "navbar-right"})
                    @Html.AntiForgeryToken()
                    @<ul class="nav navbar-nav navbar-right">
                        <li><a href="#" onclick="$('#logoutForm').submit(); return false;">Log off @User.Identity.GetUserName()</a></li>
                    </ul>
                End Using
            End If
        </div>
    </nav>
    @If Request.IsAuthenticated Then
        @<div id="actionsMenu" class="collapse container-fluid" data-controller="@ViewContext.RouteData.Values("controller")"></div>
    End If
    <div class="container-fluid body-content">
        @If TempData("WindowsLogon") IsNot Nothing Then
            @<div class="alert alert-info">@Html.Raw(TempData("WindowsLogon"))</div>
        End If
        @RenderBody()
    </div>
    @Scripts.Render("~/bundles/pts")
    @RenderSection("scripts", required:=False)
</body>
</html>
