Partial Public Class BookingInViewModel
    ''' <summary>
    ''' Nullable Integer, so it holds Nothing until a value is assigned, unlike the Boolean
    ''' properties below.
    ''' </summary>
    Public Property RequestedDrugID As Integer?
    Public Property DosingQuantity As Integer?
    Public Property PrescriptionItemID As Integer?
    Public Property NationalID As String
    Public Property LocalID As String
    ''' <summary>
    ''' Declared Date?, so either date may be Nothing on its own.
    ''' </summary>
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
    ''' <summary>
    ''' Plain Boolean, so it reads False when never set; it carries no validation attribute linking
    ''' it to PrescriptionSubTypeID.
    ''' </summary>
    Public Property requiresPrescriptionSubType As Boolean
    Public Property valuePrescriptionSubTypeID As Integer?
    Public Property pageSpecifier As String
    Public Property Prescriber As Boolean
End Class
