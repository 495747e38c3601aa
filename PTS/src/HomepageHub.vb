Imports System.Web.Services.Description
Imports Aspose.Pdf
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.SignalR
Imports Microsoft.AspNet.SignalR.Hubs
Imports PTSModels

<AuthorizeAttribute>
Public Class HomepageHub
    Inherits Hub

    ''' <summary>
    ''' Each connection joins one group per dispensary, named by its description, so the notifier
    ''' methods below must send to the same description string.
    ''' </summary>
    Public Overrides Function OnConnected() As Task
        'Get list of user's dispensaries and connect them to the relevant group

        Using db = New ApplicationDbContext
            ' If the user lookup fails, the connection still completes but joins no group and gets
            ' no notifications.
            Try
                Dim oUser = db.GetUserDetails(Me.Context.User.Identity.GetUserId, False)

                For Each oDispensary In db.GetDispensaryListForUser(oUser.Id)
                    Me.Groups.Add(Context.ConnectionId, oDispensary.Description)
                Next

                'If user is flagged as a responsiblepharmacist admin, then add them to that group too
                Dim dblhas = oUser.Claims.Where(Function(c) c.ClaimType = "SHOWRESPONSIBLE").Select(Function(c) c.ClaimValue).FirstOrDefault

                ' Only the exact string "True" counts; a missing claim gives Nothing and the user
                ' is not added.
                If dblhas = "True" Then
                    Groups.Add(Context.ConnectionId, "UpdateResponsible")
                End If
            Catch ex As Exception

            End Try
        End Using

        Return MyBase.OnConnected()
    End Function

    ''' <summary>
    ''' Shared notifiers use the hub context rather than a hub instance, so server code can call
    ''' them without a connected client. The client method names are dynamic and must match the
    ''' JavaScript handlers.
    ''' </summary>
    Friend Shared Sub EventRecorded(PTSAPIResponse As PTSAPIResponse)

        'Get a reference to the hub context
        Dim hubContext As IHubContext = GlobalHost.ConnectionManager.GetHubContext(Of HomepageHub)()

        'This will be the screening tablet calling, so if response dispensary has a value, it'll be a nominated PMR scanner,
        'whereas if no response dispensary, it's a response scanner tablet so we'll alert based on ResponseScannerText
        If Not IsNothing(PTSAPIResponse.Prescription) Then
            Try
                ' Send failures here are ignored so they never reach the caller.
                hubContext.Clients.Group(PTSAPIResponse.Prescription.DispensaryDescription).eventRecorded(PTSAPIResponse)
            Catch ex As Exception
                'Nothing more given a failure here
            End Try

        Else
            ' Only groups joined in OnConnected exist, so this reaches clients only when
            ' ResponseScannerText equals a dispensary description or "UpdateResponsible".
            hubContext.Clients.Group(PTSAPIResponse.ResponseScannerText).eventRecorded(PTSAPIResponse)
        End If

    End Sub

    ''' <summary>
    ''' This and the notifiers below require Prescription to be set, since the group comes from its
    ''' DispensaryDescription.
    ''' </summary>
    Friend Shared Sub StatusChanged(PTSAPIResponse As PTSAPIResponse)

        'Get a reference to the hub context
        Dim hubContext As IHubContext = GlobalHost.ConnectionManager.GetHubContext(Of HomepageHub)()

        'This will be called when a status changes, so we'll alert the status changed Javascript event
        hubContext.Clients.Group(PTSAPIResponse.Prescription.DispensaryDescription).statusChanged(PTSAPIResponse)


    End Sub

    Friend Shared Sub MessageStatusChanged(PTSAPIResponse As PTSAPIResponse)

        'Get a reference to the hub context
        Dim hubContext As IHubContext = GlobalHost.ConnectionManager.GetHubContext(Of HomepageHub)()

        'This will be called when a status changes, so we'll alert the status changed Javascript event
        hubContext.Clients.Group(PTSAPIResponse.Prescription.DispensaryDescription).messageStatusChanged(PTSAPIResponse)


    End Sub

    Friend Shared Sub ResponsiblePharmacistChanged(PTSAPIResponse As PTSAPIResponse)


        'Get a reference to the hub context
        Dim hubContext As IHubContext = GlobalHost.ConnectionManager.GetHubContext(Of HomepageHub)()

        ' Reaches only connections whose user had the SHOWRESPONSIBLE claim set to "True".
        hubContext.Clients.Group("UpdateResponsible").responsiblePharmacistChanged(PTSAPIResponse)

    End Sub


    Friend Shared Sub BulkUpdateStarted(PTSAPIResponse As PTSAPIResponse)

        'Get a reference to the hub context
        Dim hubContext As IHubContext = GlobalHost.ConnectionManager.GetHubContext(Of HomepageHub)()

        'This will be called when a status changes, so we'll alert the status changed Javascript event
        hubContext.Clients.Group(PTSAPIResponse.Prescription.DispensaryDescription).bulkUpdateStarted(PTSAPIResponse)

    End Sub
    Friend Shared Sub BulkUpdateCompleted(PTSAPIResponse As PTSAPIResponse)

        'Get a reference to the hub context
        Dim hubContext As IHubContext = GlobalHost.ConnectionManager.GetHubContext(Of HomepageHub)()

        'This will be called when a status changes, so we'll alert the status changed Javascript event
        hubContext.Clients.Group(PTSAPIResponse.Prescription.DispensaryDescription).bulkUpdateCompleted(PTSAPIResponse)

    End Sub
End Class
