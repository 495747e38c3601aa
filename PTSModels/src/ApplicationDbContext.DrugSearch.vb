' Searches drugs by description and returns DrugID/description pairs for a lookup, matching the
' query text without regard to case. The single method picks one source by DrugSourceList:
' dispensary drugs, ward drugs, ward stock items or the full Drugs set. It then narrows that
' source by controlled-drug schedule and discontinued status, and for some sources by the stock
' flag, the CanBeOrdered flag, an app setting and the caller's dispensary-staff claim. When a
' restricted source has no rows for the given dispensary or ward, or the setting turns it off, a
' GoTo falls back to the full Drugs query. Every query selects two columns in the database and
' then builds and de-duplicates the pairs in memory.
Imports System.Data.Entity
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Returns a list that is already filled, so the database is queried before the method returns.
    ''' Matching applies ToLower to both sides and then Contains, so q = "amox" matches "Amoxicillin
    ''' 250mg capsules", and an empty q matches every row that passes the other filters. Only the
    ''' ward stock branch treats an ID of 0 as "none chosen"; the dispensary and ward list branches
    ''' compare 0 like any other ID. Schedules defaults to the OR of all eleven categories.
    ''' </summary>
    Public Function SearchDrugsForUser(UserID As String, q As String, DrugSourceList As PrescriptionType.DrugSourceLists, Optional IncludeDiscontinued As Boolean = False, Optional DispensaryID As Integer = 0, Optional WardID As Integer = 0, Optional Schedules As Drug.ControlledDrugCategory = Drug.ControlledDrugCategory.No_controlled_drug_status Or Drug.ControlledDrugCategory.Schedule_1_CD_Lic Or Drug.ControlledDrugCategory.Schedule_2_CD Or Drug.ControlledDrugCategory.Schedule_2_CD_Exempt_Safe_Custody Or Drug.ControlledDrugCategory.Schedule_3_CD_No_Register Or Drug.ControlledDrugCategory.Schedule_3_CD_No_Register_Exempt_Safe_Custody Or Drug.ControlledDrugCategory.Schedule_3_CD_No_Register_Phenobarbital Or Drug.ControlledDrugCategory.Schedule_3_CD_No_Register_Temazepam Or Drug.ControlledDrugCategory.Schedule_4_CD_Anab Or Drug.ControlledDrugCategory.Schedule_4_CD_Benz Or Drug.ControlledDrugCategory.Schedule_5_CD_Inv, Optional StockOrNonStock As PrescriptionType.WardDrugStocks = PrescriptionType.WardDrugStocks.Both) As IEnumerable(Of KeyValuePair(Of String, String))

        ' This is read on every call. When it converts to False, both ward stock sources jump to
        ' the full Drugs search instead of reading WardStockItems.
        Dim CDLICKEY As Boolean = GetAppSetting("CDLICKEY")

        ' Get user details
        Dim usr As PTSUser = GetUserDetails(UserID, False)

        ' Get user claims
        Dim UserIsDispStaff As Boolean = GetUserClaimValue(usr, "DISPENSARYSTAFF")

        ' set schedule ints for check
        Dim SchedulesList As New List(Of Integer)
        ' Turns the flags value into a list of plain integers, because the queries test membership
        ' with List.Contains against ControlledDrug(). A category is added when all of its bits
        ' are set in Schedules. With the default argument every check passes and the list holds
        ' all eleven values. Passing Schedule_2_CD Or Schedule_5_CD_Inv adds those two, plus any
        ' other category whose bits fall inside that combination.
        If Schedules.HasFlag(Drug.ControlledDrugCategory.No_controlled_drug_status) Then
            SchedulesList.Add(Drug.ControlledDrugCategory.No_controlled_drug_status)
        End If
        If Schedules.HasFlag(Drug.ControlledDrugCategory.Schedule_1_CD_Lic) Then
            SchedulesList.Add(Drug.ControlledDrugCategory.Schedule_1_CD_Lic)
        End If
        If Schedules.HasFlag(Drug.ControlledDrugCategory.Schedule_2_CD) Then
            SchedulesList.Add(Drug.ControlledDrugCategory.Schedule_2_CD)
        End If
        If Schedules.HasFlag(Drug.ControlledDrugCategory.Schedule_2_CD_Exempt_Safe_Custody) Then
            SchedulesList.Add(Drug.ControlledDrugCategory.Schedule_2_CD_Exempt_Safe_Custody)
        End If
        If Schedules.HasFlag(Drug.ControlledDrugCategory.Schedule_3_CD_No_Register) Then
            SchedulesList.Add(Drug.ControlledDrugCategory.Schedule_3_CD_No_Register)
        End If
        If Schedules.HasFlag(Drug.ControlledDrugCategory.Schedule_3_CD_No_Register_Exempt_Safe_Custody) Then
            SchedulesList.Add(Drug.ControlledDrugCategory.Schedule_3_CD_No_Register_Exempt_Safe_Custody)
        End If
        If Schedules.HasFlag(Drug.ControlledDrugCategory.Schedule_3_CD_No_Register_Phenobarbital) Then
            SchedulesList.Add(Drug.ControlledDrugCategory.Schedule_3_CD_No_Register_Phenobarbital)
        End If
        If Schedules.HasFlag(Drug.ControlledDrugCategory.Schedule_3_CD_No_Register_Temazepam) Then
            SchedulesList.Add(Drug.ControlledDrugCategory.Schedule_3_CD_No_Register_Temazepam)
        End If
        If Schedules.HasFlag(Drug.ControlledDrugCategory.Schedule_4_CD_Anab) Then
            SchedulesList.Add(Drug.ControlledDrugCategory.Schedule_4_CD_Anab)
        End If
        If Schedules.HasFlag(Drug.ControlledDrugCategory.Schedule_4_CD_Benz) Then
            SchedulesList.Add(Drug.ControlledDrugCategory.Schedule_4_CD_Benz)
        End If
        If Schedules.HasFlag(Drug.ControlledDrugCategory.Schedule_5_CD_Inv) Then
            SchedulesList.Add(Drug.ControlledDrugCategory.Schedule_5_CD_Inv)
        End If

        Dim StcokList As New List(Of Integer)
        Select Case StockOrNonStock
            Case PrescriptionType.WardDrugStocks.NonStock
                StcokList.Add(0)
            Case PrescriptionType.WardDrugStocks.Stock
                StcokList.Add(1)
            Case Else
                StcokList.Add(0)
                StcokList.Add(1)
        End Select

        ' Every branch returns directly or jumps to SearchAllDrugs, the shared fallback inside the
        ' DrugsTable case. The dispensary and ward list branches first run a count query and then
        ' the search.
        Select Case DrugSourceList

            ' Dispensary Stock
            Case PrescriptionType.DrugSourceLists.DispensaryStockList
                ' get stock drug
                If (From d In DispensaryDrugs
                    Where d.DispensaryID = DispensaryID).Count = 0 Then

                    ' search from all drugs list
                    GoTo SearchAllDrugs

                End If

                ' Reached only when the dispensary has at least one DispensaryDrugs row. The
                ' fallback depends on whether any rows exist, not on whether one matches q. So a
                ' dispensary that has rows but none matching q returns an empty list rather than a
                ' search of all drugs.
                If IncludeDiscontinued Then
                    ' The anonymous two-column selection runs in the database. AsEnumerable moves
                    ' the rest into memory, so the KeyValuePair constructor is never translated to
                    ' SQL. Distinct then removes repeated pairs when one drug appears in several
                    ' rows, comparing both key and description.
                    Return (From d In DispensaryDrugs
                            Where d.Drug.Description.ToLower().Contains(q.ToLower()) And
                                d.DispensaryID = DispensaryID And
                                SchedulesList.Contains(d.Drug.ControlledDrug())
                            Select d.DrugID, d.Drug.Description
                                 ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()
                Else
                    ' Same query as above, with discontinued drugs excluded through the related
                    ' Drug row.
                    Return (From d In DispensaryDrugs
                            Where d.Drug.Description.ToLower().Contains(q.ToLower()) And
                                d.DispensaryID = DispensaryID And
                                d.Drug.Discontinued = False And
                                SchedulesList.Contains(d.Drug.ControlledDrug())
                            Select d.DrugID, d.Drug.Description
                                 ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()
                End If

                ' Ward locked drug
            Case PrescriptionType.DrugSourceLists.WardDrugList

                ' if not is list
                If (From d In WardDrugs
                    Where d.WardID = WardID).Count = 0 Then

                    ' search from all drugs list
                    GoTo SearchAllDrugs

                End If
                ' As with the dispensary list, a ward that has rows but none matching q gives an
                ' empty list, not the fallback.
                If IncludeDiscontinued Then

                    ' The queries apply StockOrNonStock only in this branch. Both leaves the Stock
                    ' column unfiltered, NonStock keeps rows with Stock = False, and Stock keeps
                    ' rows with Stock = True.
                    Select Case StockOrNonStock
                        Case PrescriptionType.WardDrugStocks.Both
                            Return (From d In WardDrugs
                                    Where d.Drug.Description.ToLower().Contains(q.ToLower()) And
                                            d.WardID = WardID And
                                            SchedulesList.Contains(d.Drug.ControlledDrug())
                                    Select d.DrugID, d.Drug.Description
                                     ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()
                        Case PrescriptionType.WardDrugStocks.NonStock
                            Return (From d In WardDrugs
                                    Where d.Drug.Description.ToLower().Contains(q.ToLower()) And
                                            d.WardID = WardID And
                                            SchedulesList.Contains(d.Drug.ControlledDrug()) And
                                            d.Stock = False
                                    Select d.DrugID, d.Drug.Description
                                     ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()
                        Case PrescriptionType.WardDrugStocks.Stock
                            Return (From d In WardDrugs
                                    Where d.Drug.Description.ToLower().Contains(q.ToLower()) And
                                            d.WardID = WardID And
                                            SchedulesList.Contains(d.Drug.ControlledDrug()) And
                                            d.Stock = True
                                    Select d.DrugID, d.Drug.Description
                                     ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()
                    End Select

                Else

                    ' Same three cases as above, with Drug.Discontinued = False added to each.
                    Select Case StockOrNonStock
                        Case PrescriptionType.WardDrugStocks.Both
                            Return (From d In WardDrugs
                                    Where d.Drug.Description.ToLower().Contains(q.ToLower()) And
                                            d.WardID = WardID And
                                            d.Drug.Discontinued = False And
                                            SchedulesList.Contains(d.Drug.ControlledDrug())
                                    Select d.DrugID, d.Drug.Description
                                     ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()
                        Case PrescriptionType.WardDrugStocks.NonStock
                            Return (From d In WardDrugs
                                    Where d.Drug.Description.ToLower().Contains(q.ToLower()) And
                                            d.WardID = WardID And
                                            d.Drug.Discontinued = False And
                                            SchedulesList.Contains(d.Drug.ControlledDrug()) And
                                            d.Stock = False
                                    Select d.DrugID, d.Drug.Description
                                     ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()
                        Case PrescriptionType.WardDrugStocks.Stock
                            Return (From d In WardDrugs
                                    Where d.Drug.Description.ToLower().Contains(q.ToLower()) And
                                            d.WardID = WardID And
                                            d.Drug.Discontinued = False And
                                            SchedulesList.Contains(d.Drug.ControlledDrug()) And
                                            d.Stock = True
                                    Select d.DrugID, d.Drug.Description
                                     ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()
                    End Select

                End If

                ' return all drugs
            Case PrescriptionType.DrugSourceLists.DrugsTable
' Reached either through the DrugsTable case or by GoTo from the other branches: when their source
' has no rows for the given ID, when the setting is off, or when no ward is given. It searches
' Drugs directly but still applies the schedule filter and, unless IncludeDiscontinued is set, the
' discontinued filter.
SearchAllDrugs:
                If IncludeDiscontinued Then

                    ' Description and ControlledDrug() are read from the drug row itself here,
                    ' with no related row in between.
                    Return (From d In Drugs
                            Where d.Description.ToLower().Contains(q.ToLower()) And
                                SchedulesList.Contains(d.ControlledDrug())
                            Select d.DrugID, d.Description
                                 ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()

                Else

                    ' This is what every fallback returns when IncludeDiscontinued is False.
                    Return (From d In Drugs
                            Where d.Description.ToLower().Contains(q.ToLower()) And
                                SchedulesList.Contains(d.ControlledDrug()) And
                                d.Discontinued = False
                            Select d.DrugID, d.Description
                                 ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()

                End If

                'ward stock
            Case PrescriptionType.DrugSourceLists.WardStockList, PrescriptionType.DrugSourceLists.WardStockListNoStockCheck

                ' is using local stock
                If CDLICKEY = False Then
                    ' WardStockList and WardStockListNoStockCheck take the same path in this
                    ' method. With the setting off, the caller gets the full Drugs search instead
                    ' of a ward or dispensary stock list.
                    GoTo SearchAllDrugs
                End If

                'override dispensary staff
                If UserIsDispStaff = False Then
                    ' DispensaryID is a ByVal parameter, so this reset changes only the local
                    ' value and limits dispensary filtering to dispensary staff. For a non-staff
                    ' caller passing DispensaryID = 5 and WardID = 12, the value becomes 0, the
                    ' dispensary branch is skipped, and the ward 12 stock list is searched
                    ' instead.
                    DispensaryID = 0 ' only if the user isn't dispensary staff set the dispensary id for filtering
                End If

                ' dispensary stock
                If DispensaryID > 0 Then

                    ' Only dispensary staff reach this point. WardID is ignored here, and items
                    ' are filtered by dispensary, keeping only rows with CanBeOrdered = True.
                    If IncludeDiscontinued Then

                        Return (
                            From d In WardStockItems
                            Where d.Drug.Description.ToLower().Contains(q.ToLower()) And
                                    d.DispensaryID = DispensaryID And
                                    d.CanBeOrdered = True And
                                    SchedulesList.Contains(d.Drug.ControlledDrug())
                            Select d.DrugID, d.Drug.Description
                            ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()

                    Else

                        ' Same filters as above, with discontinued drugs removed.
                        Return (
                            From d In WardStockItems
                            Where d.Drug.Description.ToLower().Contains(q.ToLower()) And
                                    d.Drug.Discontinued = False And
                                    d.DispensaryID = DispensaryID And
                                    d.CanBeOrdered = True And
                                    SchedulesList.Contains(d.Drug.ControlledDrug())
                            Select d.DrugID, d.Drug.Description
                            ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()

                    End If

                Else

                    ' no dispensary specific drugs
                    If WardID <> 0 Then

                        ' user is dispensary staff
                        If UserIsDispStaff Then

                            ' Dispensary staff who give a ward but no dispensary see every
                            ' matching item on that ward's stock list, because CanBeOrdered is not
                            ' checked here. For example, DispensaryID = 0 and WardID = 12 returns
                            ' all ward 12 items that match q and the schedules.
                            If IncludeDiscontinued Then

                                Return (
                                    From d In WardStockItems
                                    Where d.Drug.Description.ToLower().Contains(q.ToLower()) And
                                            d.WardID = WardID And
                                            SchedulesList.Contains(d.Drug.ControlledDrug())
                                    Select d.DrugID, d.Drug.Description
                                    ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()

                            Else

                                ' Same ward query for dispensary staff, with discontinued drugs
                                ' removed.
                                Return (
                                    From d In WardStockItems
                                    Where d.Drug.Description.ToLower().Contains(q.ToLower()) And
                                            d.Drug.Discontinued = False And
                                            d.WardID = WardID And
                                            SchedulesList.Contains(d.Drug.ControlledDrug())
                                    Select d.DrugID, d.Drug.Description
                                    ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()

                            End If

                        Else

                            ' not a dispensary staff so just use the wardstock list
                            If IncludeDiscontinued Then

                                ' Other callers see only ward items flagged CanBeOrdered, so an
                                ' item on the ward list with CanBeOrdered = False never appears
                                ' for them.
                                Return (
                                    From d In WardStockItems
                                    Where d.Drug.Description.ToLower().Contains(q.ToLower()) And
                                            d.WardID = WardID And
                                            d.CanBeOrdered = True And
                                            SchedulesList.Contains(d.Drug.ControlledDrug())
                                    Select d.DrugID, d.Drug.Description
                                    ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()

                            Else

                                ' Same as above, with discontinued drugs removed.
                                Return (
                                    From d In WardStockItems
                                    Where d.Drug.Description.ToLower().Contains(q.ToLower()) And
                                            d.Drug.Discontinued = False And
                                            d.WardID = WardID And
                                            d.CanBeOrdered = True And
                                            SchedulesList.Contains(d.Drug.ControlledDrug())
                                    Select d.DrugID, d.Drug.Description
                                    ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()

                            End If

                        End If
                    Else

                        ' search from all drugs list
                        GoTo SearchAllDrugs

                    End If

                End If

            ' Any other DrugSourceList value searches Drugs by description alone. Unlike
            ' SearchAllDrugs, this branch ignores the Schedules argument, so drugs in any
            ' controlled category can be returned.
            Case Else
                If IncludeDiscontinued Then
                    Return (
                        From d In Drugs
                            Where d.Description.ToLower().Contains(q.ToLower())
                            Select d.DrugID, d.Description
                            ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()
                Else
                    ' Only discontinued drugs are excluded. The pairs are still built in memory
                    ' and de-duplicated on both key and description.
                    Return (
                        From d In Drugs
                            Where d.Description.ToLower().Contains(q.ToLower()) And
                                d.Discontinued = False
                            Select d.DrugID, d.Description
                            ).AsEnumerable().Select(Function(d) New KeyValuePair(Of String, String)(d.DrugID, d.Description)).Distinct().ToList()
                End If

        End Select

    End Function

End Class
