Imports System.IO

''' <summary>
''' Logs the patient lookup's progress. Verbose levels are written only while the VERBOSELOG
''' setting is "True"; minimalToElmah is always written.
''' </summary>
Public Class EventLogger

    Public Enum LoggingLevel
        verboseToFile
        verboseToElmah
        minimalToElmah
    End Enum

    Public Shared Sub WriteLog(message As String, levels As LoggingLevel(), entryType As EventLogEntryType, elmahConnectionString As String)
        Try
            Dim verbose As Boolean
            Using db As New PTSModels.ApplicationDbContext
                verbose = db.GetAppSetting("VERBOSELOG") = "True"
            End Using
            If levels.Contains(LoggingLevel.minimalToElmah) OrElse (verbose AndAlso levels.Contains(LoggingLevel.verboseToElmah)) Then
                Elmah.ErrorLog.GetDefault(Nothing).Log(New Elmah.Error(New Exception(entryType.ToString & ": " & message)))
            End If
            If verbose AndAlso levels.Contains(LoggingLevel.verboseToFile) Then
                File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PTSPatientLookup.log"), Date.Now.ToString("s") & " " & entryType.ToString & " " & message & Environment.NewLine)
            End If
        Catch ex As Exception
            ' Logging never stops a lookup.
        End Try
    End Sub

End Class
