' Looks up a PTS user by ePrescribing ID or by barcode and flattens the user into a SimpleUserAPI
' shape. GetUserDetailsFromEPrescribingId loads a non-template user with claims, views, dispensary
' links and ward links. It then widens the dispensary list using the user's wards, and
' GetSimpleUserDetailsFromEPrescribingId builds on that result. GetSimpleUserDetailsFromBarcode
' starts from GetUserDetailsFromBarcode instead. Both builders choose defaults in the same order:
' a flagged default dispensary, ward and homepage view first, then the first entry of the
' dispensary or ward list lookup. Every public method here catches all exceptions and returns
' Nothing, so callers cannot tell a missing user from a failure.
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework
Imports System.Security.Claims
Imports System.DirectoryServices.AccountManagement
Imports Newtonsoft.Json
Imports System.Web.Mvc


Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Returns Nothing both when no user matches and when the query or the ward walk throws.
    ''' Dispensaries derived from wards are only added to the in-memory collection of the returned
    ''' user.
    ''' </summary>
    Public Function GetUserDetailsFromEPrescribingId(EPrescribingID As String) As PTSUser
        Try
            ' Template users are excluded. The Include chain loads claims, views and both link
            ' collections with their Dispensary and Ward, so the loop below can read uw.Ward. If
            ' several rows share the ID, FirstOrDefault takes one of them.
            Dim usr = Users.Where(Function(u) u.EPrescribingID = EPrescribingID AndAlso Not u.IsTemplate).Include(Function(a) a.Claims).Include(Function(b) b.UserViews).Include(Function(c) c.UserDispensaries).Include(Function(d) d.UserWards).Include(Function(e) e.UserDispensaries.Select(Function(f) f.Dispensary)).Include(Function(g) g.UserWards.Select(Function(w) w.Ward)).FirstOrDefault()
            If Not IsNothing(usr) Then
                ' The test also passes when the claim is absent, because VB compares Nothing as an
                ' empty string. So only users whose DISPENSARYSTAFF value is exactly "True" keep
                ' their stored dispensary list unchanged.
                If (From c In usr.Claims Where c.ClaimType = "DISPENSARYSTAFF" Select c.ClaimValue).FirstOrDefault() <> "True" Then
                    'automatically add any valid dispensaries that are not in the users list, but are within their ward list.
                    'this allows the ward list to be used as a method of automatically adding dispensaries
                    If IsNothing(usr.UserDispensaries) Then
                        ' Gives the Add below a collection to append to when none was loaded.
                        usr.UserDispensaries = New List(Of UserDispensary)
                    End If
                    For Each uw In usr.UserWards
                        For Each w In uw.Ward.Dispensaries
                            ' Matching on DispensaryID means a dispensary the user already holds,
                            ' or one reached through two wards, is added once. Example: wards A
                            ' and B both link dispensary 5 and the user holds 3; the list gains 5
                            ' once and 3 is untouched.
                            If usr.UserDispensaries.Where(Function(ud) ud.DispensaryID = w.DispensaryID).Count = 0 Then
                                ' Added entries show on the homepage but are never default, so the
                                ' isDefault search in the simple builders still only finds stored
                                ' defaults.
                                usr.UserDispensaries.Add(New UserDispensary With {.Dispensary = w.Dispensary, .DispensaryID = w.DispensaryID, .displayOnHomepage = True, .isDefault = False, .PTSUser = usr, .PTSUserId = usr.Id})
                            End If
                        Next
                    Next
                End If
                Return usr
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Barcode in the result echoes the input rather than a value read from the user.
    ''' </summary>
    Public Function GetSimpleUserDetailsFromBarcode(UserBarcode As String) As SimpleUserAPI
        Try
            ' If no user is found, usr is Nothing and the next line throws; the outer Catch then
            ' returns Nothing.
            Dim usr As PTSUser = GetUserDetailsFromBarcode(UserBarcode, False)
            Dim sUser As New SimpleUserAPI With {.Barcode = UserBarcode, .Id = usr.Id, .DefaultBookinPrescriptionTypeID = usr.DefaultBookinPrescriptionTypeID, .DefaultBookinPrinterID = usr.DefaultBookinPrinterID, .DefaultBookinWardID = usr.DefaultBookinWardID, .JobRoleID = usr.JobRoleID, .Name = usr.Name, .ProfRegNo = usr.ProfRegNo, .ReceiveDispensaryNotifications = usr.ReceiveDispensaryNotifications, .EMail = usr.Email, .PhoneNumber = usr.PhoneNumber}
            If Not IsNothing(usr.Claims) Then
                For Each c In usr.Claims
                    ' Claims are copied as type/value pairs, and several claims of the same type
                    ' are all kept.
                    sUser.Claims.Add(New KeyValuePair(Of String, String)(c.ClaimType, c.ClaimValue))
                Next
            End If
            'Find the user default dispensary
            If Not IsNothing(usr.UserDispensaries) Then
                Dim defdisp = usr.UserDispensaries.Where(Function(d) d.isDefault).FirstOrDefault()
                If Not IsNothing(defdisp) Then
                    sUser.DefaultDispensaryID = defdisp.DispensaryID
                    Try
                        ' Only the first printer of the default dispensary is used. If there is
                        ' none, or Dispensary is not loaded, the inner Catch leaves
                        ' DefaultPrinterID unset but keeps the dispensary ID.
                        sUser.DefaultPrinterID = defdisp.Dispensary.DispensaryPrinters(0).PrinterID
                    Catch ex As Exception

                    End Try
                End If
            End If

            ' Reached when no dispensary is flagged isDefault or the collection is missing. The
            ' order of GetDispensaryListForUser decides which dispensary becomes the fallback.
            If IsNothing(sUser.DefaultDispensaryID) Then
                'No default dispensary found, load first one instead
                Dim disps = GetDispensaryListForUser(usr.Id)
                If Not IsNothing(disps) Then
                    sUser.DefaultDispensaryID = disps(0).DispensaryID
                    Try
                        sUser.DefaultPrinterID = disps(0).DispensaryPrinters(0).PrinterID
                    Catch ex As Exception

                    End Try
                End If
            End If

            'Find the user default ward
            If Not IsNothing(usr.UserWards) Then
                Dim defhn = usr.UserWards.Where(Function(d) d.IsDefault).FirstOrDefault()
                If Not IsNothing(defhn) Then
                    ' With a flagged default ward, sUser.Wards is not filled here, so the ward
                    ' list reaches callers only on the fallback paths below.
                    sUser.DefaultWardID = defhn.WardID
                Else
                    'No default Ward found, load first one instead
                    Dim hns = GetWardListForUser(usr.Id, False)
                    If Not IsNothing(hns) Then
                        ' The first ward returned by GetWardListForUser becomes the default, and
                        ' the loop then copies every returned ward as an ID/description pair.
                        sUser.DefaultWardID = hns(0).WardID
                        For Each hn In hns
                            sUser.Wards.Add(New KeyValuePair(Of Integer, String)(hn.WardID, hn.Description))
                        Next
                    End If
                End If
            Else
                'No default Ward found, load first one instead
                Dim hns = GetWardListForUser(usr.Id, False)
                If Not IsNothing(hns) Then
                    ' Same fallback as above, used when the user has no ward collection at all.
                    sUser.DefaultWardID = hns(0).WardID
                    For Each hn In hns
                        sUser.Wards.Add(New KeyValuePair(Of Integer, String)(hn.WardID, hn.Description))
                    Next
                End If
            End If

            'Find the user default view
            If Not IsNothing(usr.UserViews) Then
                ' The homepage tab stays unset when no view is flagged default; unlike
                ' dispensaries and wards, there is no first-entry fallback.
                Dim defview = usr.UserViews.Where(Function(t) t.IsDefault).FirstOrDefault()
                If Not IsNothing(defview) Then
                    sUser.DefaultHomepageTabID = defview.HomepageTabID
                End If
            End If


            Return sUser

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Picks defaults the same way as the barcode version, but Barcode is filled from UserName,
    ''' claims are not copied and the Wards list is never filled.
    ''' </summary>
    Public Function GetSimpleUserDetailsFromEPrescribingId(EPrescribingID As String) As SimpleUserAPI
        Try
            Dim usr As PTSUser = GetUserDetailsFromEPrescribingId(EPrescribingID)
            ' A Nothing result from GetUserDetailsFromEPrescribingId makes this line throw, and
            ' the outer Catch returns Nothing.
            Dim sUser As New SimpleUserAPI With {.Barcode = usr.UserName, .Id = usr.Id, .DefaultBookinPrescriptionTypeID = usr.DefaultBookinPrescriptionTypeID, .DefaultBookinPrinterID = usr.DefaultBookinPrinterID, .DefaultBookinWardID = usr.DefaultBookinWardID, .JobRoleID = usr.JobRoleID, .Name = usr.Name, .ProfRegNo = usr.ProfRegNo, .ReceiveDispensaryNotifications = usr.ReceiveDispensaryNotifications, .EMail = usr.Email, .PhoneNumber = usr.PhoneNumber}
            'Find the user default dispensary
            If Not IsNothing(usr.UserDispensaries) Then
                Dim defdisp = usr.UserDispensaries.Where(Function(d) d.isDefault).FirstOrDefault()
                If Not IsNothing(defdisp) Then
                    sUser.DefaultDispensaryID = defdisp.DispensaryID
                    Try
                        ' As in the barcode version, a missing printer only leaves
                        ' DefaultPrinterID unset.
                        sUser.DefaultPrinterID = defdisp.Dispensary.DispensaryPrinters(0).PrinterID
                    Catch ex As Exception

                    End Try
                End If
            End If

            If IsNothing(sUser.DefaultDispensaryID) Then
                'No default dispensary found, load first one instead
                Dim disps = GetDispensaryListForUser(usr.Id)
                If Not IsNothing(disps) Then
                    sUser.DefaultDispensaryID = disps(0).DispensaryID
                    Try
                        sUser.DefaultPrinterID = disps(0).DispensaryPrinters(0).PrinterID
                    Catch ex As Exception

                    End Try
                End If
            End If

            'Find the user default ward
            If Not IsNothing(usr.UserWards) Then
                Dim defhn = usr.UserWards.Where(Function(d) d.IsDefault).FirstOrDefault()
                If Not IsNothing(defhn) Then
                    sUser.DefaultWardID = defhn.WardID
                Else
                    'No default Ward found, load first one instead
                    Dim hns = GetWardListForUser(usr.Id, False)
                    If Not IsNothing(hns) Then
                        ' Only the ward ID is taken from the fallback list here; the ward
                        ' descriptions are discarded.
                        sUser.DefaultWardID = hns(0).WardID
                    End If
                End If
            Else
                'No default Ward found, load first one instead
                Dim hns = GetWardListForUser(usr.Id, False)
                If Not IsNothing(hns) Then
                    sUser.DefaultWardID = hns(0).WardID
                End If
            End If

            'Find the user default view
            If Not IsNothing(usr.UserViews) Then
                Dim defview = usr.UserViews.Where(Function(t) t.IsDefault).FirstOrDefault()
                If Not IsNothing(defview) Then
                    sUser.DefaultHomepageTabID = defview.HomepageTabID
                End If
            End If


            Return sUser

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
