''' <summary>
''' A new instance reports success with empty texts; Prescription stays Nothing unless the call sets
''' it.
''' </summary>
Public Class PTSAPIResponse

    ''' <summary>
    ''' The message returned by the API call
    ''' </summary>
    Public Property ResponseText As String = ""
    ''' <summary>
    ''' The code to display when scanned in a scanner
    ''' </summary>
    Public Property ResponseScannerText As String = ""
    ''' <summary>
    ''' Did the API call encounter an error?
    ''' </summary>
    Public Property WasError As Boolean = False
    ''' <summary>
    ''' Prescription affected by the API call
    ''' </summary>
    Public Property Prescription As SimplePrescriptionAPI

End Class
