''' <summary>
''' Flat user summary for the API, holding identity and contact fields plus booking-in defaults as
''' nullable ids. The job role and the default dispensary, ward, homepage tab and printer are also
''' nullable ids, so an unset value is Nothing rather than 0. Wards are id/name pairs and Claims are
''' type/value pairs, and both start as empty lists on a new instance.
''' </summary>
Public Class SimpleUserAPI

    Public Property Id As String
    Public Property Barcode As String
    Public Property Name As String
    Public Property ProfRegNo As String
    Public Property EMail As String
    Public Property PhoneNumber As String
    Public Property ReceiveDispensaryNotifications As Boolean

    Public Property DefaultBookinPrinterID As Integer?
    Public Property DefaultBookinPrescriptionTypeID As Integer?
    Public Property DefaultBookinWardID As Integer?


    Public Property JobRoleID As Integer?
    ''' <summary>
    ''' Claim DEFAULTDISPENSARY
    ''' </summary>
    Public Property DefaultDispensaryID As Integer?
    ''' <summary>
    ''' Claim DEFAULTWARD
    ''' </summary>
    Public Property DefaultWardID As Integer?
    ''' <summary>
    ''' Claim DEFAULTHOMEPAGETAB
    ''' </summary>
    Public Property DefaultHomepageTabID As Integer?
    ''' <summary>
    ''' Claim DEFAULTPRINTERID
    ''' </summary>
    Public Property DefaultPrinterID As Integer?

    Public Property Wards As New List(Of KeyValuePair(Of Integer, String))
    Public Property Claims As New List(Of KeyValuePair(Of String, String))


End Class
