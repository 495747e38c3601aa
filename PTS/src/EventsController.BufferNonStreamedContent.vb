' Declares the kinds of target an event can refer to, and a Web API message handler that passes
' each request down the pipeline and then buffers the response body in memory when the host's
' buffer policy asks for buffered output.
Imports System.Data.Entity
Imports System.Net.Http
Imports System.Threading
Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.Web.Http.Controllers
Imports System.Web.Http.Hosting
Imports PTS.Reports
Imports System.Web
Imports System.Web.UI.WebControls
Imports Rotativa
Imports Newtonsoft.Json
Imports PagedList
Imports System.Net.Mail
Imports PTS.Classes
Imports System.Security
Imports PTSModels
Imports System.Threading.Tasks

Partial Public Class EventsController
    Inherits System.Web.Http.ApiController

    ''' <summary>
    ''' None is 0, so an unset TargetTypes value reads as None.
    ''' </summary>
    Public Enum TargetTypes As Integer
        None = 0
        Prescription = 1
        Bag = 2
        Ward = 3
        WardGroup = 4
    End Enum

End Class

Public Class BufferNonStreamedContentHandler
    Inherits DelegatingHandler

    ''' <summary>
    ''' Forwards to the inner handler; the async override awaits this wrapper rather than calling
    ''' MyBase.SendAsync itself.
    ''' </summary>
    Private Function SendAsyncShim(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)

        Return MyBase.SendAsync(request, cancellationToken)

    End Function

    Protected Overrides Async Function SendAsync(request As HttpRequestMessage, cancellationToken As CancellationToken) As Task(Of HttpResponseMessage)

        Dim response As HttpResponseMessage = Await SendAsyncShim(request, cancellationToken)


        ' Buffers only when the response has a body and the configured IHostBufferPolicySelector
        ' says its output should be buffered.
        If response.Content IsNot Nothing AndAlso DirectCast(request.GetConfiguration().Services.GetService(GetType(IHostBufferPolicySelector)), IHostBufferPolicySelector).UseBufferedOutputStream(response) Then

            ' Reads the whole body into memory before the response is returned.
            Await response.Content.LoadIntoBufferAsync()

        End If

        Return response

    End Function

End Class
