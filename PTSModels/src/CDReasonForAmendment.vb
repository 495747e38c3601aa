' Defines an amendment reason mapped to the CDReasonsForAmendment table. Type gives the kind of
' change, and ApplicableRegisters gives which registers may offer the reason.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

<Table("CDReasonsForAmendment")>
Public Class CDReasonForAmendment
    Public Property CDReasonForAmendmentID As Integer
    <Required>
    <MaxLength(100, ErrorMessage:="The field Description can be a maximum of 100 characters long.")>
    Public Property Description As String
    <Required>
    <Display(Name:="Type of Amendment")>
    Public Property Type As AmendmentType
    <Required>
    <Display(Name:="Applicable Registers")>
    Public Property ApplicableRegisters As ApplicableRegister
    Public Enum AmendmentType
        Amendment = 0
        Removal = 1
        Destuction = 2
    End Enum
    ''' <summary>
    ''' Values are explicit, so stored integers keep their meaning if members are reordered. Both
    ''' (2) is a separate value, not Ward and Dispensary combined.
    ''' </summary>
    Public Enum ApplicableRegister
        Ward = 0
        Dispensary = 1
        Both = 2
    End Enum
End Class
