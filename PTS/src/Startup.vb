Imports Microsoft.AspNet.SignalR
Imports Microsoft.Owin
Imports Microsoft.Owin.Security
Imports Microsoft.Owin.Security.Cookies
Imports Microsoft.AspNet.Identity
Imports Owin

Partial Public Class Startup

    ''' <summary>
    ''' Builds the OWIN pipeline in registration order: authentication first, then the
    ''' stream-wrapping step, then the SignalR endpoint.
    ''' </summary>
    Public Sub Configuration(app As IAppBuilder)
        ' Auth middleware must run first so SignalR hubs see the signed-in user.
        ConfigureAuth(app)
        ' Mono's System.Web response cannot flush asynchronously, as SignalR's transports do.
        AppBuilderUseExtensions.Use(app, Function(context As IOwinContext, nextStep As Func(Of Task))
                                             ' The wrapper is installed before calling the next
                                             ' step, so every later component, SignalR included,
                                             ' writes through it.
                                             context.Response.Body = New SynchronousFlushStream(context.Response.Body)
                                             Return nextStep()
                                         End Function)
        ' Registered after the wrapping step so hub traffic passes through the wrapper; moving
        ' this above the Use call would leave SignalR on the unwrapped stream.
        app.MapSignalR()
    End Sub

End Class

''' <summary>
''' Passes everything to the response stream it wraps; an asynchronous flush is done synchronously.
''' </summary>
Friend Class SynchronousFlushStream
    Inherits IO.Stream
    ''' <summary>
    ''' The wrapped response stream; all members except FlushAsync forward to it.
    ''' </summary>
    Private ReadOnly inner As IO.Stream

    Public Sub New(stream As IO.Stream)
        inner = stream
    End Sub

    ''' <summary>
    ''' Blocks the calling thread on the inner stream's synchronous Flush and returns an
    ''' already-completed task; the cancellation token is ignored.
    ''' </summary>
    Public Overrides Function FlushAsync(cancellationToken As Threading.CancellationToken) As Task
        inner.Flush()
        Return Task.FromResult(0)
    End Function

    ''' <summary>
    ''' Fixed capabilities: callers see a write-only, non-seekable stream whatever the inner stream
    ''' reports.
    ''' </summary>
    Public Overrides ReadOnly Property CanRead As Boolean = False
    Public Overrides ReadOnly Property CanSeek As Boolean = False
    Public Overrides ReadOnly Property CanWrite As Boolean = True
    Public Overrides ReadOnly Property Length As Long
        Get
            Return inner.Length
        End Get
    End Property
    Public Overrides Property Position As Long
        Get
            Return inner.Position
        End Get
        Set(value As Long)
            inner.Position = value
        End Set
    End Property
    Public Overrides Sub Flush()
        inner.Flush()
    End Sub
    Public Overrides Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer
        Return inner.Read(buffer, offset, count)
    End Function
    Public Overrides Function Seek(offset As Long, origin As IO.SeekOrigin) As Long
        Return inner.Seek(offset, origin)
    End Function
    Public Overrides Sub SetLength(value As Long)
        inner.SetLength(value)
    End Sub
    ''' <summary>
    ''' Bytes go straight through without buffering, so order and content match what the caller
    ''' passed.
    ''' </summary>
    Public Overrides Sub Write(buffer() As Byte, offset As Integer, count As Integer)
        inner.Write(buffer, offset, count)
    End Sub
End Class
