' Defines a device base keyed by a string identifier, with Scanner mapped to the Scanners table.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Public Class Device
    <MaxLength(500)>
    Public Property DeviceID As String
    Public Enum appTypes
        DeliveryApp
        ScannerApp
    End Enum
End Class

<Table("Scanners")>
Public Class Scanner
    Inherits Device
End Class
