' Stand-in for ELMAH (Elmah.dll): writes each raised or logged error as one line (time, type, message, stack) to a log file and to Trace.
Imports System.IO
Imports System.Web

Namespace Elmah

    ''' <summary>One error to log, taken from an exception when it is created.</summary>
    Public Class [Error]
        Friend ReadOnly Time As DateTime = DateTime.Now
        Friend ReadOnly Exception As Exception

        Public Sub New(e As Exception)
            Exception = e
        End Sub
    End Class

    ''' <summary>Appends errors to elmah.log in ELMAH_LOG_DIR, else the site's App_Data, else the temp folder.</summary>
    Public Class ErrorLog
        Private Shared ReadOnly Gate As New Object

        Public Shared Function GetDefault(context As HttpContext) As ErrorLog
            Return New ErrorLog
        End Function

        Public Function Log(e As [Error]) As String
            Dim id = Guid.NewGuid().ToString()
            Dim ex = e.Exception
            Dim stack = ex.StackTrace & If(ex.InnerException Is Nothing, "", " ---> " & ex.InnerException.ToString())
            Dim line = String.Join(vbTab, e.Time.ToString("yyyy-MM-dd HH:mm:ss.fff"), id, ex.GetType().FullName, ex.Message, stack).Replace(vbCrLf, " ").Replace(vbLf, " ")
            Trace.TraceError("ELMAH " & line)
            Dim dir = Environment.GetEnvironmentVariable("ELMAH_LOG_DIR")
            If String.IsNullOrEmpty(dir) Then dir = If(String.IsNullOrEmpty(HttpRuntime.AppDomainAppPath), Path.GetTempPath(), Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data"))
            SyncLock Gate
                Directory.CreateDirectory(dir)
                File.AppendAllText(Path.Combine(dir, "elmah.log"), line & Environment.NewLine)
            End SyncLock
            Return id
        End Function
    End Class

    ''' <summary>Raises an exception to the error log; works with or without a current HTTP context.</summary>
    Public Class ErrorSignal
        Public Shared Function FromCurrentContext() As ErrorSignal
            Return New ErrorSignal
        End Function

        Public Sub Raise(e As Exception)
            ErrorLog.GetDefault(HttpContext.Current).Log(New [Error](e))
        End Sub
    End Class

End Namespace
