Public Class BookingInViewModel
    ''' <summary>
    ''' Each new instance gets a fresh Guid, so two view models never share an ID unless one is
    ''' assigned.
    ''' </summary>
    Public Property BookingInViewModelID As Guid = Guid.NewGuid
    Public Property RequestedDrugID As Integer?
    Public Property DosingQuantity As Integer?
    Public Property PrescriptionItemID As Integer?
    Public Property NationalID As String
    Public Property LocalID As String
    Public Property FinishDate As Date?
    Public Property StartDate As Date?
    Public Property valueRequestedDrugID As Integer?
    ''' <summary>
    ''' Required only when PrescriptionTypeID equals 1; any other value, or Nothing, lets this stay
    ''' empty.
    ''' </summary>
    <RequiredIf("PrescriptionTypeID", 1, ErrorMessage:="Required")>
    Public Property PrescriptionSubTypeID As Integer?
    Public Property numberOfItems As Integer?
    Public Property requiresPassword As Boolean
    ''' <summary>
    ''' The PasswordRequired check reads requiresPassword from this same object, so set that flag
    ''' before validation runs.
    ''' </summary>
    <PasswordRequired(ErrorMessage:="Required")>
    Public Property password As String
    Public Property requiresPrescriptionSubType As Boolean
    Public Property valuePrescriptionSubTypeID As Integer?
    Public Property PrescriptionTypeID As Integer?
    Public Property pageSpecifier As String
    Public Property Prescriber As Boolean
End Class
