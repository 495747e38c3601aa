''' <summary>
''' A caller may leave some fields out: quantity then defaults to 1, userPassword to an empty string
''' and dateRecorded to Nothing.
''' </summary>
Public Class PTSAPIEvent

    ''' <summary>
    ''' userBarcode
    ''' </summary>
    Public Property userBarcode As String
    ''' <summary>
    ''' targetId
    ''' </summary>
    Public Property targetId As Integer?
    ''' <summary>
    ''' targetType
    ''' </summary>
    Public Property targetType As TargetTypes
    ''' <summary>
    ''' activityId
    ''' </summary>
    Public Property activityId As Integer
    ''' <summary>
    ''' dateRecorded
    ''' </summary>
    Public Property dateRecorded As Date? = Nothing
    ''' <summary>
    ''' quantity
    ''' </summary>
    Public Property quantity As Integer = 1
    ''' <summary>
    ''' userPassword
    ''' </summary>
    Public Property userPassword As String = ""

End Class
