''' <summary>
''' dateResponsible defaults to Date.Now, with the time of day, when the object is built.
''' dateRecorded stays Nothing.
''' </summary>
Public Class PTSAPIResponsiblePharmacist

    ''' <summary>
    ''' responsiblePharmacistBarcode
    ''' </summary>
    Public Property responsiblePharmacistBarcode As String
    ''' <summary>
    ''' recordedByBarcode
    ''' </summary>
    Public Property recordedByBarcode As String
    ''' <summary>
    ''' dispensaryId
    ''' </summary>
    Public Property dispensaryId As Integer
    ''' <summary>
    ''' dateRecorded
    ''' </summary>
    Public Property dateRecorded As Date? = Nothing
    ''' <summary>
    ''' for which date are we setting the responsible pharmacist
    ''' </summary>
    Public Property dateResponsible As Date = Date.Now

End Class
