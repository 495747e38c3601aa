' Builds, in one constructor call, everything a view needs to draw the actions menu for one user.
' It loads the user's record, printers, wards, dispensaries and prescription types, plus a set of
' Boolean flags read from the user's claims and app settings. A single database context is opened
' for the whole build and disposed at the end. The controller name then picks what extra data is
' loaded: note lists and a bag count for the home and search pages, licence figures for the
' dispensary page, and nothing more for the rest.
Imports System.Web

Public Class ActionsMenu
    ''' <summary>
    ''' Collections start as new empty lists, so any the constructor does not fill for a given
    ''' controller or role stay empty rather than Nothing, and a view can loop over all of them
    ''' safely.
    ''' </summary>
    Public Property dischargelounges As New List(Of Ward)
    Public Property wardstockwards As New List(Of Ward)
    Public Property wardstockdispensaries As New List(Of Dispensary)
    Public Property prescriptiontypes As New List(Of PrescriptionType)
    Public Property newCDUserRole As JobRole
    Public Property closeddispensaries As New List(Of Dispensary)
    Public Property nonDefaultDispensaries As New List(Of Dispensary)
    Public Property nonDefaultWards As New List(Of Ward)
    ''' <summary>
    ''' Default label for the register link; the constructor swaps it for the ward stock text only
    ''' when a dispensary staff user has at least one dispensary holding ward stock.
    ''' </summary>
    Public Property CDRegisterDescription As String = "CD Register"
    Public Property editingUser As PTSUser
    Public Property printers As New List(Of Printer)
    Public Property cancelList As New List(Of Note)
    Public Property suspendList As New List(Of Note)
    Public Property errorList As New List(Of Note)
    Public Property otherList As New List(Of Note)
    Public Property activityList As New List(Of Activity)
    Public Property collectList As New List(Of Note)
    Public Property deliverList As New List(Of Note)
    Public Property bagCount As Integer
    ''' <summary>
    ''' Each flag from here down is False until the constructor assigns it from the user's claim or
    ''' app setting of the matching purpose.
    ''' </summary>
    Public Property endOfDayOK As Boolean
    Public Property cancelOK As Boolean
    Public Property suspendOK As Boolean
    Public Property collectOK As Boolean
    Public Property deliverOK As Boolean
    Public Property notesOK As Boolean
    Public Property errorOK As Boolean
    Public Property bagOK As Boolean
    Public Property editHomepageTab As Boolean
    Public Property editPassword As Boolean
    Public Property recordactivityOK As Boolean
    Public Property printUserBarcodeOK As Boolean
    Public Property bookinOK As Boolean
    Public Property changewardOK As Boolean
    Public Property wardstocklicenceOK As Boolean
    Public Property useQR As Boolean
    ''' <summary>
    ''' The next three are filled only when the controller is Dispensaries, and stay zero or Nothing
    ''' otherwise.
    ''' </summary>
    Public Property maxDispensaries As Integer
    Public Property totalDispensaries As Integer
    Public Property licenseMessage As String
    Public Property controllerName As String
    ''' <summary>
    ''' Filled only for the Home and SearchAndReports controllers.
    ''' </summary>
    Public Property usingCollection As Boolean
    Public Property usingDelivery As Boolean

    ''' <summary>
    ''' All loading happens inside one Using block, so the context is disposed even if a query
    ''' throws; such an exception propagates out of the constructor.
    ''' </summary>
    Public Sub New(UserId As String, Controller As String)

        Using db As New ApplicationDbContext

            controllerName = Controller

            ' The user must be loaded first, because every claim check and the default dispensary
            ' and ward lookups below read from editingUser.
            editingUser = db.GetUserDetails(UserId, False)

            'get printers for this user
            printers = db.GetPrintersForUser(UserId, -1, -1).ToList

            'discharge lounge(s)
            dischargelounges = db.GetWardListForUser(UserId, False).Where(Function(d) d.IsDischargeLounge).ToList
            'wardstock wards
            wardstockwards = db.GetWardListForUser(UserId, True).ToList
            'dispensaries that currently offer wardstock to at least one ward that the user has access to
            If db.GetUserClaimValue(editingUser, "DISPENSARYSTAFF") Then
                ' Keeps only dispensaries whose ward stock list has at least one entry; for
                ' example, two dispensaries holding 3 and 0 entries give a list of one.
                wardstockdispensaries = db.GetDispensaryListForUser(UserId).Where(Function(d) d.WardStockList.Count > 0).ToList
                If wardstockdispensaries.Count > 0 Then
                    CDRegisterDescription = My.Resources.DisplayResources.WardStockList
                End If
            End If
            'prescription types for a RECEIVING pharmacy

            If db.GetUserClaimValue(editingUser, "DISPENSARYSTAFF") Then
                ' The ID passed is that of the user's default dispensary; if none is marked
                ' default, FirstOrDefault yields 0, the same value the generic wards branch passes
                ' below.
                prescriptiontypes = db.getPrescriptionTypeListForUser(UserId, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, (From d In editingUser.UserDispensaries Where d.isDefault = True Select d.DispensaryID).FirstOrDefault)
                nonDefaultDispensaries = (From d In editingUser.UserDispensaries Where d.isDefault = False Select d.Dispensary).ToList
                ' The claim is compared as text, so only the exact string False enables barcode
                ' printing and any other value leaves it off.
                If db.GetUserClaimValue(editingUser, "ISGENERIC") = "False" Then
                    printUserBarcodeOK = True
                Else
                    printUserBarcodeOK = False
                End If
            Else
                ' get prescription types for a generic wards account
                prescriptiontypes = db.getPrescriptionTypeListForUser(UserId, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, True, 0)
                If db.GetUserClaimValue(editingUser, "ISGENERIC") = "False" Then
                    ' Only non-generic ward users get their non-default wards; generic accounts
                    ' keep the empty list.
                    nonDefaultWards = (From w In editingUser.UserWards Where w.IsDefault = False Select w.Ward).ToList

                End If
            End If

            endOfDayOK = db.GetUserClaimValue(editingUser, "ENDOFDAY")
            cancelOK = db.GetUserClaimValue(editingUser, "CANCEL")
            suspendOK = db.GetUserClaimValue(editingUser, "SUSPEND")
            collectOK = db.GetUserClaimValue(editingUser, "COLLECT")
            deliverOK = db.GetUserClaimValue(editingUser, "DELIVER")
            notesOK = db.GetUserClaimValue(editingUser, "CREATENOTES")
            errorOK = db.GetUserClaimValue(editingUser, "ERROR")
            bagOK = db.GetUserClaimValue(editingUser, "BAG")
            editHomepageTab = db.GetUserClaimValue(editingUser, "EDITVIEWS")
            editPassword = db.GetUserClaimValue(editingUser, "PASSWORD")
            recordactivityOK = db.GetUserClaimValue(editingUser, "RECORDACTIVITY")
            ' Generic accounts never record activity, whatever RECORDACTIVITY holds, so this
            ' override must stay after that claim is read.
            If db.GetUserClaimValue(editingUser, "ISGENERIC") = "True" Then
                recordactivityOK = False
            End If
            bookinOK = db.GetUserClaimValue(editingUser, "BOOKIN")
            changewardOK = db.GetUserClaimValue(editingUser, "MOVETODISCHARGE")
            wardstocklicenceOK = db.GetAppSetting("CDLICKEY")

            ' CInt throws on a non-numeric setting value, and that exception aborts the whole
            ' construction.
            newCDUserRole = db.GetJobRole(CInt(db.GetAppSetting("CDNEWROLE")), False)
            closeddispensaries = db.GetClosedDispensariesForUser(UserId)

            useQR = db.GetUsingQRDefaultForUser(UserId)

            printers = printers

            Select Case Controller
                Case "Home", "SearchAndReports"
                    'viewing the autosuggest controls
                    usingCollection = db.GetAppSetting("COLLECTION")
                    usingDelivery = db.GetAppSetting("DELIVERY")

                    ' Counts every row in the bag table, not only bags linked to this user.
                    bagCount = (From b In db.Bags Select b).Count

                    ' Each menu list joins note types with AddRange; ErrorWithCancellation and
                    ' ErrorWithSuspension notes are fetched again for errorList, so such a note
                    ' appears in two lists.
                    cancelList = db.GetNotesByType(Note.NoteTypes.Cancellation, Prescription.PrescriptionStatus.Pending, editingUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.ActionsMenu)
                cancelList.AddRange(db.GetNotesByType(Note.NoteTypes.ErrorWithCancellation, Prescription.PrescriptionStatus.Pending, editingUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.ActionsMenu))
                suspendList = db.GetNotesByType(Note.NoteTypes.Suspension, Prescription.PrescriptionStatus.Pending, editingUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.ActionsMenu)
                suspendList.AddRange(db.GetNotesByType(Note.NoteTypes.ErrorWithSuspension, Prescription.PrescriptionStatus.Pending, editingUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.ActionsMenu))
                errorList = db.GetNotesByType(Note.NoteTypes.ErrorOnly, Prescription.PrescriptionStatus.Pending, editingUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.ActionsMenu)
                errorList.AddRange(db.GetNotesByType(Note.NoteTypes.ErrorWithCancellation, Prescription.PrescriptionStatus.Pending, editingUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.ActionsMenu))
                errorList.AddRange(db.GetNotesByType(Note.NoteTypes.ErrorWithSuspension, Prescription.PrescriptionStatus.Pending, editingUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.ActionsMenu))
                ' Other notes are the one list queried with the Delivered status instead of
                ' Pending.
                otherList = db.GetNotesByType(Note.NoteTypes.Other, Prescription.PrescriptionStatus.Delivered, editingUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.ActionsMenu)
                    activityList = db.GetNonPrescriptionRelatedActivitiesForUser(UserId)
                    collectList = db.GetNotesByType(Note.NoteTypes.Collection, Prescription.PrescriptionStatus.Pending, editingUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.ActionsMenu)
                    deliverList = db.GetNotesByType(Note.NoteTypes.Delivery, Prescription.PrescriptionStatus.Pending, editingUser.JobRoleID, PrescriptionTypeRolePermission.PrescriptionTypeRolePermissions.Create, Note.MenuShown.ActionsMenu)
                Case "Dispensaries"
                    'viewing dispensary license settings
                    maxDispensaries = PTSHelpers.MaxDispensaries()
                    totalDispensaries = db.Dispensaries.Count
                    ' Placeholders are filled with Replace rather than String.Format, so a
                    ' resource text missing one just skips it; with a maximum of 5, {1} becomes 5.
                    licenseMessage = My.Resources.DisplayResources.MaxDispensaryLicences.Replace("{0}", db.GetAppSetting("COMPANY")).Replace("{1}", maxDispensaries.ToString).Replace("{2}", db.GetAppSetting("SUPPORTID"))
                ' These controllers need no extra data, so the menu-specific fields keep their
                ' default values.
                Case "Users", "Activities", "Bags", "Drugs",
                 "Notes", "PrescriptionTypes",
                 "Wards", "WardGroups", "Misc"

            End Select
            End Using
        
End Sub
End Class
