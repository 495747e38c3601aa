' Deletes a delivery-app device or scanner record by its DeviceID, choosing the table from the app
' type and saving at once.
Imports Microsoft.AspNet.Identity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Web
Imports System.DirectoryServices.AccountManagement

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Returns True only when a matching row was found, removed and saved; only the first match is
    ''' deleted, so duplicate DeviceIDs leave the others behind.
    ''' </summary>
    Public Function RemoveDevice(ByVal DeviceID As String, ByVal appType As Device.appTypes) As Boolean
        Select Case appType
            Case Device.appTypes.DeliveryApp
                Dim dev = Devices.Where(Function(d) d.DeviceID = DeviceID).FirstOrDefault
                If Not IsNothing(dev) Then
                    Devices.Remove(dev)
                    SaveChanges()
                    Return True
                End If
                Return False
            Case Device.appTypes.ScannerApp
                Dim scan = Scanners.Where(Function(d) d.DeviceID = DeviceID).FirstOrDefault
                If Not IsNothing(scan) Then
                    Scanners.Remove(scan)
                    SaveChanges()
                    Return True
                End If
                Return False
        End Select
        ' Any appType other than DeliveryApp or ScannerApp removes nothing and reports False.
        Return False
    End Function


    Private Class WaitingMessage
        Property activity As String
        Property NoOfPres As Integer
        Property NoOfItems As Integer
        Property RAG As String


    End Class





End Class
