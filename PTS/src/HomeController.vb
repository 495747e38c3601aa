' Builds pieces of the home page: an HTML header for a user's saved view, and the data for the
' About partial view. About gathers the signed-in user's dispensary contact lines. When the user
' holds the support-contact claim, it also asks a remote support service for the contract expiry
' date. It then reads an optional changelog file and passes everything to the view through
' ViewData. LoadHeader and About each open their own ApplicationDbContext and dispose of it before
' returning.
Imports PTSModels
Imports Microsoft.AspNet.Identity
Imports System.Net
Imports System.Data.Entity
Imports System.IO
Imports System.Web.Mvc
Imports System.Web.Hosting
Imports System.Net.Http
Imports System.Xml
Imports System.Reflection

Partial Public Class HomeController
    Inherits System.Web.Mvc.Controller

    Function LoadHeader(userViewID As Integer) As String
        Dim header As String
        Using context As New ApplicationDbContext
            Dim _userview As UserView = context.GetUserView(User.Identity.GetUserId, userViewID)
            ' The view description is HTML-encoded, but the tab filter description is appended as
            ' returned, so that method's output goes straight into the markup.
            header = "<h1 style='margin-top:0px;margin-bottom:0px;' class='text-uppercase'>" & WebUtility.HtmlEncode(_userview.UserViewDescription) & "</h1>" & context.GetHomepageTabFilterDescription(_userview.HomepageTabID, False)
        End Using

        Return header
    End Function

    Function TestDisplay() As ActionResult
        Return View()
    End Function

    Function About() As PartialViewResult
        Using Context As New ApplicationDbContext()

            ViewData("Organisation") = Context.GetAppSetting("COMPANY")
            Dim _user = Context.GetUserDetails(User.Identity.GetUserId, False)
            Dim _contactDetails As String = ""
            Dim _Response As String = ""
            For Each _dispensary In _user.UserDispensaries
                If Not IsNothing(_dispensary.Dispensary.ContactInformation) AndAlso _dispensary.Dispensary.ContactInformation <> "" Then
                    ' The "description: " prefix is left out when the user has exactly one
                    ' dispensary. Each entry ends in "<br/>", which is trimmed from the last entry
                    ' further down.
                    _contactDetails += (IIf(_user.UserDispensaries.Count = 1, "", WebUtility.HtmlEncode(_dispensary.Dispensary.Description) & ": ") & WebUtility.HtmlEncode(_dispensary.Dispensary.ContactInformation) & "<br/>")
                End If
            Next

            ' Any failure in this block, including network and XML errors, falls through to the
            ' same "unable to contact" message. IsSupportContact may already be "True" by then.
            Try
                If Context.GetUserClaimValue(_user, "SUPPORTCONTACT") = "True" Then
                    ViewData("IsSupportContact") = "True"
                    'get the supportID 
                    If PTSShared.checkInternetConnection() Then
                        ' This sets the protocol for the whole process, so later outgoing
                        ' connections in the app domain are also affected.
                        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 'use TLS 1.2
                        Using client As New HttpClient()
                            Dim SupportID As String = Context.GetAppSetting("SUPPORTID")
                            ' The call blocks on .Result until the remote service answers, and the
                            ' request thread waits for it.
                            _Response = client.GetStringAsync("https://elranix.com/supportsystem/SupportDetails.asmx/GetSupportInfo?supportid=" & SupportID).Result
                            Dim _xmlDoc As New XmlDocument()
                            ' With no resolver, external DTDs and entities named in the response
                            ' are not fetched.
                            _xmlDoc.XmlResolver = Nothing
                            _xmlDoc.LoadXml(_Response)
                            Dim _contractInfo As Date? = Nothing
                            Try
                                ' The element text is converted implicitly to a date. A missing
                                ' element (Item(0) is Nothing) or unparsable text throws, which
                                ' leaves the value empty and produces the "unable to obtain"
                                ' message.
                                _contractInfo = _xmlDoc.GetElementsByTagName("ExpiryDate").Item(0).InnerText
                            Catch ex As Exception
                                _contractInfo = Nothing
                            End Try

                            If _contractInfo.HasValue Then
                                If _contractInfo < Date.Now Then
                                    _Response = "<div style='margin-bottom:0px;' class='alert alert-danger' role='alert'>" &
                                                "Your support contract expired on " & _contractInfo.Value.ToShortDateString & ". " & My.Resources.DisplayResources.TelreZaRenewal & ".</div>"
                                ElseIf _contractInfo < DateAdd(DateInterval.Month, 2.0, Date.Now) Then 'indicate that support is about to expire
                                    _Response = "<div style='margin-bottom:0px;' class='alert alert-warning' role='alert'>" &
                                                "Your support will expire on " & _contractInfo.Value.ToShortDateString & ". " & My.Resources.DisplayResources.TelreZaRenewal & ".</div>"
                                Else
                                    _Response = "<div style='margin-bottom:0px;' class='alert alert-success' role='alert'>" &
                                                "Your support does not expire until " & _contractInfo.Value.ToShortDateString & ".</div>"
                                End If
                            Else
                                _Response = "<div style='margin-bottom:0px;' class='alert alert-danger' role='alert'>" &
                                                "Unable to obtain contract details from support id provided (" & SupportID & ").</div>"
                            End If

                        End Using
                    Else
                        _Response = "<div style='margin-bottom:0px;' class='alert alert-danger' role='alert'>" &
                                                "Unable to contact TelreZa to obtain contract details.</div>"
                    End If
                Else 'user should not see contact details
                    ViewData("IsSupportContact") = "False"
                    _Response = ""
                End If

            Catch ex As Exception
                _Response = "<div style='margin-bottom:0px;' class='alert alert-danger' role='alert'>" &
                                                "Unable to contact TelreZa to obtain contract details.</div>"
            End Try

            Dim changelogLocation = HostingEnvironment.MapPath("~/Content/changelog.html")
            ' When the file is absent, changelogtext is never set, and the view must cope with a
            ' missing key.
            If IO.File.Exists(changelogLocation) Then
                Dim changes As String = IO.File.ReadAllText(changelogLocation)
                ViewData("changelogtext") = changes
            End If

            ViewData("SupportResponse") = _Response
            ViewData("LoggedOnUser") = _user.Name & " (" & _user.UserName & ")"
            If _contactDetails.EndsWith("<br/>") Then
                ' This removes the five characters of the last "<br/>". For example, "A: x<br/>B:
                ' y<br/>" becomes "A: x<br/>B: y".
                _contactDetails = Left(_contactDetails, _contactDetails.Length - 5)
            End If
            ViewData("ContactDetails") = _contactDetails
        End Using

        ' The version reported comes from the assembly containing this controller.
        ViewData("PTSVersion") = Assembly.GetExecutingAssembly.GetName.Version.ToString
        Return PartialView("~/Views/Shared/About.vbhtml")
    End Function

End Class
