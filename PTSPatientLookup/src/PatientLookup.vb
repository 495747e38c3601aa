' Looks up patients and suppliers in one or more external patient-administration sources, and
' writes imported patients back to them. Each public method first reads the comma-separated
' PASDSNS app setting through ApplicationDbContext. A first entry of NONE disables the method and
' DEMO returns built-in sample data. In the two patient-detail look-ups, HL7 sends queries to the
' host;port entries that follow. Otherwise the entries are ODBC connection strings, which the
' look-ups try in order until one returns rows and the import writes through the first only.
' Patient searches take their SQL from app settings, which the private BindTemplate turns into
' positional ODBC parameters. Failure comes back as Nothing, False or marker values rather than
' exceptions.
Imports System.Data.Odbc
Imports NHapi.Model.V24.Datatype
Imports NHapiTools.Model.V24.Segment
Imports NHapi.Base.Parser
Imports NHapi.Base.Model
Imports NHapi.base
Imports NHapiTools
Imports NHapiTools.Base.Net
Imports System.Text.RegularExpressions

''' <summary>
''' Every member is Shared and there is no instance state. Each call opens, uses and closes its own
''' ODBC connection or MLLP client.
''' </summary>
Public Class PatientLookup


    ''' <summary>
    ''' Selects which identifier a look-up matches on and returns. Local is the hospital number
    ''' (lnkphn in the ward query, the LOCALIDF and LOCALIDQRY settings). National is nhs_no, or the
    ''' NATIDF and NATIDQRY settings.
    ''' </summary>
    Public Enum PatientIdTypes
        Local = 0
        National = 1
    End Enum

    ''' <summary>
    ''' Returns the active inpatients on a ward as pairs keyed by the chosen ID, with display text
    ''' "Surname, Forenames (ID)", for example key "H123" and value "Smith, Jane (H123)". Returns
    ''' Nothing for NONE, when no DSN has rows, or on any exception. In the last two cases
    ''' patientlisterror receives a message. It is left untouched on success, so a caller reusing
    ''' the variable should clear it first.
    ''' </summary>
    Public Shared Function GetActiveInpatientsOnWard(ByVal wardId As String, ByVal PatientIDType As PatientIdTypes, Optional ByRef patientlisterror As String = "") As List(Of KeyValuePair(Of String, String))

        Dim result As New List(Of KeyValuePair(Of String, String))
        Dim sqlp As String

        ' The national query joins patient_basic to the active-inpatient view and the ward table,
        ' giving one row per patient on the ward and skipping patients whose nhs_no is blank. The
        ' single ? is the ward code.
        If PatientIDType = PatientLookup.PatientIdTypes.National Then

            sqlp = "SELECT patient_basic.nhs_no, patient_basic.forenames, patient_basic.surname, x_active_inpatients.ward " &
                "FROM JAC.patient_basic patient_basic, JAC_Super.x_active_inpatients x_active_inpatients, JAC.ward ward " &
                "WHERE (patient_basic.lnkpid=x_active_inpatients.lnkpid) AND (x_active_inpatients.lnklrb=ward.lnklrb) " &
                "AND (ward.code=?) " &
                "AND (patient_basic.nhs_no <> '') " &
                "ORDER BY x_active_inpatients.ward, patient_basic.surname"
        Else

            ' The local query also joins patient_hospital_no, so a patient holding several
            ' hospital numbers gives one row per number, and blank numbers are excluded. Both
            ' queries sort by ward then surname, and the returned list keeps that order.
            sqlp = "SELECT patient_basic.nhs_no, patient_basic.forenames, patient_basic.surname, patient_hospital_no.lnkphn, x_active_inpatients.ward " &
                "FROM JAC.patient_basic patient_basic, JAC.patient_hospital_no patient_hospital_no, JAC_Super.x_active_inpatients x_active_inpatients, JAC.ward ward " &
                "WHERE (patient_hospital_no.lnkpid = patient_basic.lnkpid) AND (patient_basic.lnkpid=x_active_inpatients.lnkpid) AND (x_active_inpatients.lnklrb=ward.lnklrb) " &
                "AND (ward.code=?) " &
                "AND (patient_hospital_no.lnkphn <> '') " &
                "ORDER BY x_active_inpatients.ward, patient_basic.surname"
        End If
        Using db As New PTSModels.ApplicationDbContext

            ' Entry 0 is either a mode keyword or the first connection string. index then walks
            ' through the later entries when a DSN returns no rows.
            Dim PASdsns() As String = db.GetAppSetting("PASDSNS").Split(",")
            Dim index As Integer = 0
            If PASdsns(0) = "NONE" Then
                Return Nothing
            ElseIf PASdsns(0) = "DEMO" Then
                ' DEMO returns these two fixed entries whatever the ward or ID type, and sets no
                ' error text.
                result.Add(New KeyValuePair(Of String, String)("123456", "Anne Othertest (123456)"))
                result.Add(New KeyValuePair(Of String, String)("789012", "Jim Mctesterson (789012)"))
                Return result

            End If
            Dim PASConnection As New Odbc.OdbcConnection(PASdsns(index))
            Dim PASCommand As New Odbc.OdbcCommand(sqlp, PASConnection)
            ' ODBC binds by position, so the parameter name is only a label. A Nothing ward code
            ' is sent as "", which only matches a ward whose code is blank.
            PASCommand.Parameters.AddWithValue("@wardcode", If(wardId, ""))
            Dim PASReader As Odbc.OdbcDataReader = Nothing
            Try
                ' One pass per DSN: open, query, then either return the rows or point the same
                ' connection at the next connection string and go round again.
                Do
                    Try
                        ' The connection is closed before Open because OdbcConnection.Open throws
                        ' on a connection that is already open. Errors from Close are ignored so
                        ' they can't stop the attempt.
                        If PASCommand.Connection.State <> PASConnection.State.Closed Then PASCommand.Connection.Close()
                    Catch ex As Exception

                    End Try

                    PASCommand.Connection.Open()

                    PASReader = PASCommand.ExecuteReader

                    ' HasRows is tested before reading, so an empty result moves on to the next
                    ' DSN instead of returning an empty list.
                    If PASReader.HasRows Then
                        Do While PASReader.Read
                            If PatientIDType = PatientLookup.PatientIdTypes.National Then
                                ' For national look-ups, nhs_no is both the key and the bracketed
                                ' ID in the display text.
                                result.Add(New KeyValuePair(Of String, String)(PASReader.Item("nhs_no"), PASReader.Item("surname") & ", " & PASReader.Item("forenames") & " (" & PASReader.Item("nhs_no") & ")"))
                            Else
                                result.Add(New KeyValuePair(Of String, String)(PASReader.Item("lnkphn"), PASReader.Item("surname") & ", " & PASReader.Item("forenames") & " (" & PASReader.Item("lnkphn") & ")"))
                            End If

                        Loop
                        ' Returning from inside Try still runs the Finally block, which closes the
                        ' reader and the connection.
                        Return result
                    Else

                        ' Example: with PASDSNS "dsnA,dsnB", a miss on dsnA moves index to 1. A
                        ' miss on dsnB makes index 2, past the last entry, so the method gives up
                        ' with the error message.
                        index += 1
                        If index > PASdsns.Length - 1 Then
                            patientlisterror = "No Active Inpatients found for ward.code: " & wardId
                            Return Nothing
                        End If
                        Try
                            If PASCommand.Connection.State <> PASConnection.State.Closed Then PASCommand.Connection.Close()
                        Catch ex As Exception

                        End Try

                        ' The connection object is reused with the next connection string, and
                        ' PASCommand stays bound to it with its ward-code parameter.
                        PASConnection.ConnectionString = PASdsns(index)

                    End If
                Loop

            Catch ex As Exception
                ' Any exception, including failure to open one DSN, ends the search without trying
                ' later DSNs, and its message is passed back through patientlisterror.
                patientlisterror = ex.Message
                Return Nothing

            Finally
                Try

                    ' Cleanup runs on every exit path. Errors raised while closing are swallowed
                    ' so they can't replace the value already being returned.
                    If PASReader IsNot Nothing AndAlso PASReader.IsClosed = False Then PASReader.Close()
                    If PASCommand.Connection.State <> PASConnection.State.Closed Then PASCommand.Connection.Close()
                Catch ex As Exception

                End Try
            End Try
        End Using

    End Function

    ''' <summary>
    ''' Returns the suppliers whose name contains searchstring, each as one string of the name and
    ''' its non-blank address lines joined by "&lt;br/&gt;". Returns Nothing, with no error text,
    ''' for NONE, when no DSN has a match, or on any exception. DEMO filters a built-in list
    ''' instead.
    ''' </summary>
    Public Shared Function GetSupplierName(searchstring As String) As List(Of String)

        Dim supplierList As New List(Of String)
        Dim concatenatedValue As String = ""
        Using db As New PTSModels.ApplicationDbContext

            Dim PASdsns() As String = db.GetAppSetting("PASDSNS").Split(",")
            Dim index As Integer = 0
            If PASdsns(0) = "NONE" Then
                Return Nothing
            ElseIf PASdsns(0) = "DEMO" Then
                ' GoTo leaves the Using block, so db is disposed before the demo list is built.
                GoTo DemoSupplierList
            End If

            ' ISNULL turns missing address parts into '' so the row loop only has to test for
            ' blank text. Suppliers with a NULL name are excluded.
            Dim sqlp = "SELECT supplier_basic_common.supplier_name, 
                                    ISNULL(supplier_basic_common.address_1,'') as address_1, 
                                    ISNULL(supplier_basic_common.address_2,'') as address_2, 
                                    ISNULL(supplier_basic_common.address_3,'') as address_3, 
                                    ISNULL(supplier_basic_common.postcode,'') as postcode
                                    FROM JAC.supplier_basic_common supplier_basic_common
                                    WHERE supplier_basic_common.supplier_name IS NOT NULL
                                    AND lower(supplier_basic_common.supplier_name) like ?
                                    ORDER BY supplier_basic_common.supplier_name"

            Dim PASConnection As New Odbc.OdbcConnection(PASdsns(index))
            Dim PASCommand As New Odbc.OdbcCommand(sqlp, PASConnection)
            ' The term is wrapped in % for a contains match. Both the column and searchstring
            ' are lower-cased.
            PASCommand.Parameters.AddWithValue("@search", "%" & LCase(searchstring) & "%")
            ' An empty or Nothing searchstring gives the bound pattern "%%", which matches every
            ' supplier that has a name.
            Dim PASReader As Odbc.OdbcDataReader = Nothing
            Try
                ' Same DSN loop as the ward look-up: the first DSN with any matching supplier
                ' supplies the whole list.
                Do
                    Try
                        If PASCommand.Connection.State <> PASConnection.State.Closed Then PASCommand.Connection.Close()
                    Catch ex As Exception

                    End Try

                    PASCommand.Connection.Open()

                    PASReader = PASCommand.ExecuteReader

                    If PASReader.HasRows Then
                        Do While PASReader.Read

                            ' Example: name "Acme", address_1 "1 Road", address_2 and address_3
                            ' blank, and a postcode gives "Acme<br/>1 Road<br/>" followed by the
                            ' postcode. Blank parts are skipped, so no empty lines appear.
                            concatenatedValue = PASReader.Item("supplier_name")

                            If PASReader.Item("address_1").ToString <> "" Then concatenatedValue &= "<br/>" & PASReader.Item("address_1").ToString
                            If PASReader.Item("address_2").ToString <> "" Then concatenatedValue &= "<br/>" & PASReader.Item("address_2").ToString
                            If PASReader.Item("address_3").ToString <> "" Then concatenatedValue &= "<br/>" & PASReader.Item("address_3").ToString
                            If PASReader.Item("postcode").ToString <> "" Then concatenatedValue &= "<br/>" & PASReader.Item("postcode").ToString

                            ' NULL names are filtered by the query, so this only drops a row whose
                            ' name and every address part are blank. The reset below makes each
                            ' supplier start from empty.
                            If concatenatedValue <> "" Then supplierList.Add(concatenatedValue)
                            concatenatedValue = ""

                        Loop
                        Return supplierList
                    Else

                        ' With no matches, move to the next DSN. Past the last one the method
                        ' returns Nothing, the same value it uses for NONE and for errors.
                        index += 1
                        If index > PASdsns.Length - 1 Then

                            Return Nothing
                        End If
                        Try
                            If PASCommand.Connection.State <> PASConnection.State.Closed Then PASCommand.Connection.Close()
                        Catch ex As Exception

                        End Try

                        PASConnection.ConnectionString = PASdsns(index)

                    End If
                Loop

            Catch ex As Exception
                ' Exceptions are not logged here and simply give Nothing.
                Return Nothing

            Finally
                Try

                    If PASReader IsNot Nothing AndAlso PASReader.IsClosed = False Then PASReader.Close()
                    If PASCommand.Connection.State <> PASConnection.State.Closed Then PASCommand.Connection.Close()
                Catch ex As Exception

                End Try
            End Try
        End Using

' Reached only through the GoTo when PASDSNS starts with DEMO.
DemoSupplierList:
        Dim list = New List(Of String)
        Dim supplierList1 = {
            New With {.supplier_name = "Medical Products", .address_1 = "1 Testington Road", .address_2 = "Testington", .address_3 = "Testershire", .postcode = "TE5 7NG"},
            New With {.supplier_name = "Pat's Medical Products", .address_1 = "2 Testington Road", .address_2 = "Testington", .address_3 = "", .postcode = "TE5 7NG"},
            New With {.supplier_name = "Pills and things", .address_1 = "5 Testington avenue", .address_2 = "Testington", .address_3 = "Testershire", .postcode = "TE5 7NG"},
            New With {.supplier_name = "Acme Supplies", .address_1 = "47 Acasia Avenue", .address_2 = "Testington", .address_3 = "", .postcode = "TE5 7NG"},
            New With {.supplier_name = "All the Pills ltd", .address_1 = "A shed", .address_2 = "Somewhere", .address_3 = "", .postcode = ""},
            New With {.supplier_name = "Medicines for u", .address_1 = "1 A Road", .address_2 = "A Town", .address_3 = "Testershire", .postcode = "TE5 7NG"},
            New With {.supplier_name = "Medical Products r us", .address_1 = "1 somewhere", .address_2 = "Industrial", .address_3 = "Testershire", .postcode = "TE5 7NG"},
            New With {.supplier_name = "NHS Meds", .address_1 = "56 made up street", .address_2 = "Testington", .address_3 = "Testershire", .postcode = "TE5 7NG"},
            New With {.supplier_name = "Medical Stuff", .address_1 = "111 high street", .address_2 = "Testington", .address_3 = "Testershire", .postcode = "TE5 7NG"},
            New With {.supplier_name = "Some Products", .address_1 = "1000 Testington Road", .address_2 = "Testington", .address_3 = "Testershire", .postcode = "TE5 7NG"},
            New With {.supplier_name = "Pill u like ltd", .address_1 = "1 Lovely Street", .address_2 = "Somewhere", .address_3 = "Nice", .postcode = "TE5 7NG"}
        }.ToList

        ' The demo filter is case-insensitive because both sides are upper-cased. For example
        ' "pill" matches three of the eleven entries.
        Dim query =
            From supp In supplierList1
            Where supp.supplier_name.ToUpper.Contains(searchstring.ToUpper)

        ' Demo rows get the same "<br/>" formatting as ODBC rows, so callers see the same shape
        ' from both paths.
        For Each item In query.ToList

            concatenatedValue = item.supplier_name

            If item.address_1 <> "" Then concatenatedValue &= "<br/>" & item.address_1
            If item.address_2 <> "" Then concatenatedValue &= "<br/>" & item.address_2
            If item.address_3 <> "" Then concatenatedValue &= "<br/>" & item.address_3
            If item.postcode <> "" Then concatenatedValue &= "<br/>" & item.postcode

            If concatenatedValue <> "" Then list.Add(concatenatedValue)

            concatenatedValue = ""

        Next



        ' Unlike the ODBC path, the demo path returns an empty list rather than Nothing when
        ' nothing matches.
        Return list


    End Function

    ''' <summary>
    ''' Turns an SQL template from the app settings into ODBC text with ? markers, and appends each
    ''' bound value to parameterValues in the order its ? appears. A bare {KEY} becomes ? bound to
    ''' values(KEY). A single-quoted literal ('' escapes allowed) that contains any placeholder
    ''' becomes one ?, bound to its unescaped text with the placeholders filled in. Literals without
    ''' placeholders are left as written. Example, with PATIENTID = "H123": "WHERE id =
    ''' '{PATIENTID}' AND flag = 'Y'" becomes "WHERE id = ? AND flag = 'Y'" with values ["H123"].
    ''' </summary>
    Private Shared Function BindTemplate(ByVal template As String, ByVal values As Dictionary(Of String, String), ByVal parameterValues As List(Of String)) As String
        ' Keys are regex-escaped so they match literally, and group 1 captures the key for the
        ' dictionary lookup. Matching is case-sensitive, so {patientid} is left in place when the
        ' key is PATIENTID.
        Dim placeholderPattern As String = "\{(" & String.Join("|", values.Keys.Select(Function(k) Regex.Escape(k))) & ")\}"
        Dim placeholder As New Regex(placeholderPattern)
        ' Quoted literals come first in the alternation, so a placeholder inside quotes is
        ' consumed with its literal and never replaced on its own. Replace scans left to right,
        ' which keeps parameterValues in the same order as the ? markers in the output.
        Return Regex.Replace(template, "'(?:[^']|'')*'|" & placeholderPattern,
            Function(m As Match)
                If m.Value.StartsWith("'") Then
                    If Not placeholder.IsMatch(m.Value) Then Return m.Value
                    ' The quotes are removed and doubled quotes undone before filling. For example
                    ' '%{FAMILYNAME}%' with FAMILYNAME "SMITH" binds "%SMITH%", so LIKE patterns
                    ' in the template still work once bound.
                    Dim literal As String = m.Value.Substring(1, m.Value.Length - 2).Replace("''", "'")
                    parameterValues.Add(placeholder.Replace(literal, Function(p As Match) values(p.Groups(1).Value)))
                    Return "?"
                End If
                ' A bare placeholder binds its value exactly. The dictionary lookup always
                ' succeeds because the pattern only matches keys that are in values.
                parameterValues.Add(values(m.Groups(1).Value))
                Return "?"
            End Function)
    End Function

    ''' <summary>
    ''' Writes one delimited line of a patient import into the PAS tables the ODBC look-up reads, through the first
    ''' PASDSNS connection. The line holds, in this order, the columns GetActiveInpatientsOnWard reads: national ID,
    ''' forename, family name, local ID. The patient holding that local ID is updated; otherwise a new patient is
    ''' added with it. IDs are stored as the look-up cleans them (no spaces, upper case). Returns True when a row
    ''' was written; False for NONE, DEMO and HL7, for a line without a local ID, or on an error.
    ''' </summary>
    Public Shared Function ImportOrUpdatePatient(ByVal PatientDetails As String, ByVal delimiter As String) As Boolean
        Dim result As Boolean = False
        ' Each field is trimmed after splitting. A Nothing line becomes a single empty field and
        ' so fails the four-field check below. Fields beyond the fourth are ignored.
        Dim fields() As String = Split(If(PatientDetails, ""), delimiter).Select(Function(f) f.Trim).ToArray

        Using db As New PTSModels.ApplicationDbContext
            Dim PASdsns() As String = db.GetAppSetting("PASDSNS").Split(",")
            ' Only entry 0 of PASDSNS is ever written to; later DSNs that the look-ups search are
            ' not updated.
            If PASdsns(0) = "NONE" OrElse PASdsns(0) = "DEMO" OrElse PASdsns(0) = "HL7" OrElse fields.Length < 4 Then Return result
            Dim nationalId As String = fields(0).Replace(" ", "").ToUpper()
            ' This cleaning matches what GetPatientDetails does to the ID it searches for, so "h
            ' 123" is stored as "H123".
            Dim localId As String = fields(3).Replace(" ", "").ToUpper()
            If localId = "" Then Return result

            Dim PASConnection As New Odbc.OdbcConnection(PASdsns(0))
            ' ODBC binds by position: the parameter names below are only labels, and what matters
            ' is that values are added in the order of the ? markers.
            Dim PASCommand As New Odbc.OdbcCommand("SELECT lnkpid FROM JAC.patient_hospital_no WHERE lnkphn = ?", PASConnection)
            Try
                PASCommand.Connection.Open()
                PASCommand.Parameters.AddWithValue("@lnkphn", localId)
                ' ExecuteScalar gives Nothing when no hospital-number row matches, which selects
                ' the insert branch.
                Dim lnkpid As Object = PASCommand.ExecuteScalar()
                ' Cleared so the next statement's parameters start again at the first position.
                PASCommand.Parameters.Clear()
                If IsNothing(lnkpid) Then
                    ' A new patient takes the next free link number and the local ID as its hospital number.
                    PASCommand.CommandText = "SELECT COALESCE(MAX(lnkpid), 0) + 1 FROM JAC.patient_basic"
                    lnkpid = PASCommand.ExecuteScalar()
                    PASCommand.CommandText = "INSERT INTO JAC.patient_basic (lnkpid, nhs_no, forenames, surname) VALUES (?, ?, ?, ?)"
                    PASCommand.Parameters.AddWithValue("@lnkpid", lnkpid)
                    PASCommand.Parameters.AddWithValue("@nhsno", nationalId)
                    PASCommand.Parameters.AddWithValue("@forenames", fields(1))
                    PASCommand.Parameters.AddWithValue("@surname", fields(2))
                    ' The patient_basic row is written here. The hospital-number INSERT prepared
                    ' next is run by the shared ExecuteNonQuery after the If.
                    PASCommand.ExecuteNonQuery()
                    PASCommand.CommandText = "INSERT INTO JAC.patient_hospital_no (lnkphn, lnkpid) VALUES (?, ?)"
                    PASCommand.Parameters.Clear()
                    PASCommand.Parameters.AddWithValue("@lnkphn", localId)
                    PASCommand.Parameters.AddWithValue("@lnkpid", lnkpid)
                Else
                    PASCommand.CommandText = "UPDATE JAC.patient_basic SET nhs_no = ?, forenames = ?, surname = ? WHERE lnkpid = ?"
                    PASCommand.Parameters.AddWithValue("@nhsno", nationalId)
                    PASCommand.Parameters.AddWithValue("@forenames", fields(1))
                    PASCommand.Parameters.AddWithValue("@surname", fields(2))
                    PASCommand.Parameters.AddWithValue("@lnkpid", lnkpid)
                End If
                ' Runs either the hospital-number insert or the update. True only when at least
                ' one row changed, so an update whose lnkpid has no patient_basic row returns
                ' False.
                result = PASCommand.ExecuteNonQuery() > 0
            Catch ex As Exception
                ' Errors are neither logged nor rethrown; the caller only sees False.
                result = False
            Finally
                Try
                    ' Close errors are swallowed so the result already computed is what the method
                    ' returns.
                    If PASCommand.Connection.State <> ConnectionState.Closed Then PASCommand.Connection.Close()
                Catch ex As Exception

                End Try
            End Try
        End Using

        Return result
    End Function

    ''' <summary>
    ''' Looks up one patient by local or national ID and returns a BookingInViewModel whose Patients
    ''' list holds the outcome; only the fields the PrescriptionType shows are filled. ODBC mode
    ''' adds one patient, a "Not"/"Found" placeholder, or a "**Patient Lookup Failed**" marker. HL7
    ''' mode adds one patient per server that answered, DEMO invents one, and NONE returns Nothing.
    ''' ElmahConnectionString is passed through to every log call.
    ''' </summary>
    Public Shared Function GetPatientDetails(ByVal PatientID As String, ByVal PatientIDType As PatientIdTypes, ByVal PrescriptionType As PTSModels.PrescriptionType, Optional ElmahConnectionString As String = "") As PTSModels.BookingInViewModel

        Try
            ' Spaces are removed and letters upper-cased, so "abc 123" becomes "ABC123". A Nothing
            ' ID makes Replace throw; the error is swallowed and PatientID stays Nothing.
            PatientID = PatientID.Replace(" ", "").ToUpper()
        Catch ex As Exception

        End Try

        Try
            ' Defaults used when the caller passes no settings. The two versions differ only in
            ' that the ID matching PatientIDType is shown and the other is not. DOB, names and
            ' address are shown; gender, title, email and mobile are not.
            If IsNothing(PrescriptionType) Then
                If PatientIDType = PatientIdTypes.Local Then
                    PrescriptionType = New PTSModels.PrescriptionType With {.Abbreviation = "", .Active = True, .AmberMethod = PTSModels.PrescriptionType.AmberMethodologies.MinutesUntilTarget, .AmberNumber = 75, .Colour = "000000", .Description = "", .EPrescribeStartType = PTSModels.PrescriptionType.EPrescribeStartTypes.Never, .isRegimen = False, .ItemsDescription = "Item", .LabelStyle = PTSModels.PrescriptionType.LabelStyles.Normal, .NoOfPatientsForBookingIn = 1, .PrintLabels = 1, .PrintLabelStatus = PTSModels.PrescriptionType.LabelPrintStatus.Complete, .PrintTickets = 0, .RecordCollection = False, .RecordDelivery = False, .requiresPassword = False, .RestartDays = 0, .SendHL7StatusChangeMessages = False, .ShowAddress = True, .ShowDOB = True, .ShowDrugs = PTSModels.PrescriptionType.DrugEntry.NoDrug, .ShowEMail = False, .ShowFamilyname = True, .ShowForename = True, .ShowGender = False, .ShowLocalID = True, .ShowMobile = False, .ShowNationalID = False, .ShowOnHomepageStats = False, .ShowRequestedDateTime = False, .ShowTitle = False}
                Else
                    PrescriptionType = New PTSModels.PrescriptionType With {.Abbreviation = "", .Active = True, .AmberMethod = PTSModels.PrescriptionType.AmberMethodologies.MinutesUntilTarget, .AmberNumber = 75, .Colour = "000000", .Description = "", .EPrescribeStartType = PTSModels.PrescriptionType.EPrescribeStartTypes.Never, .isRegimen = False, .ItemsDescription = "Item", .LabelStyle = PTSModels.PrescriptionType.LabelStyles.Normal, .NoOfPatientsForBookingIn = 1, .PrintLabels = 1, .PrintLabelStatus = PTSModels.PrescriptionType.LabelPrintStatus.Complete, .PrintTickets = 0, .RecordCollection = False, .RecordDelivery = False, .requiresPassword = False, .RestartDays = 0, .SendHL7StatusChangeMessages = False, .ShowAddress = True, .ShowDOB = True, .ShowDrugs = PTSModels.PrescriptionType.DrugEntry.NoDrug, .ShowEMail = False, .ShowFamilyname = True, .ShowForename = True, .ShowGender = False, .ShowLocalID = False, .ShowMobile = False, .ShowNationalID = True, .ShowOnHomepageStats = False, .ShowRequestedDateTime = False, .ShowTitle = False}
                End If

            End If
        Catch ex As Exception

        End Try


        Dim result As New PTSModels.BookingInViewModel
        Dim thatpatient As New PTSModels.PatientViewModel
        Dim reader As Odbc.OdbcDataReader = Nothing
        Dim PASCommand As Odbc.OdbcCommand
        Dim PASdsns() As String

        Using db As New PTSModels.ApplicationDbContext

            ' The first entry is a mode keyword or the first connection string. In HL7 mode the
            ' entries after it are host;port pairs.
            PASdsns = db.GetAppSetting("PASDSNS").Split(",")
            Dim index As Integer = 0
            If PASdsns(0) = "NONE" Then
                Return Nothing
            ElseIf PASdsns(0) = "DEMO" Then
                ' GoTo leaves the Using block and disposes db. The DEMO and HL7 paths skip the
                ' NATIDF/LOCALIDF formatting below, so they work on the cleaned ID only.
                GoTo RandomLookupplease
            ElseIf PASdsns(0) = "HL7" Then
                GoTo HL7Lookup

            End If

            If PatientIDType = PatientIdTypes.National Then
                ' The format setting wraps the cleaned ID. With a LOCALIDF value such as
                ' "RX{PATIENTID}", ID "H123" becomes "RXH123"; a format without the token replaces
                ' the ID entirely.
                PatientID = db.GetAppSetting("NATIDF").Replace("{PATIENTID}", PatientID)
            Else
                PatientID = db.GetAppSetting("LOCALIDF").Replace("{PATIENTID}", PatientID)
            End If

            Dim parameterValues As New List(Of String)

            ' *** Connect to host and set up to receive results

            Dim sqlp As String = BindTemplate(db.GetAppSetting(If(PatientIDType = PatientIdTypes.National, "NATIDQRY", "LOCALIDQRY")),
                                              New Dictionary(Of String, String) From {{"PATIENTID", PatientID}}, parameterValues)

            ' The list is created before the loop so every return path below has somewhere to add
            ' its patient.
            result.Patients = New List(Of PTSModels.PatientViewModel)



            ' Each pass builds a new connection and command for PASdsns(index), with the same SQL
            ' and parameters. Found: the patient is returned. Not found with DSNs left: go to the
            ' next one. Not found in the last DSN: placeholder patient. An exception on any DSN:
            ' failure marker, and later DSNs are not tried.
            Do
                ' The connection string itself is written to the log.
                EventLogger.WriteLog("Attempting lookup on connection: " & PASdsns(index), {EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Information, ElmahConnectionString)
                Try
                    Dim aConnection As New Odbc.OdbcConnection(PASdsns(index))
                    PASCommand = New Odbc.OdbcCommand(sqlp, aConnection)
                    ' The p0, p1… names are labels only; ODBC binds these values by position in
                    ' the order BindTemplate produced.
                    For p As Integer = 0 To parameterValues.Count - 1
                        PASCommand.Parameters.AddWithValue("@p" & p, parameterValues(p))
                    Next

                    reader = Nothing
                    PASCommand.Connection.Open()
                    reader = PASCommand.ExecuteReader()
                    ' Column names are read so the query may return any subset of the optional
                    ' columns. Array Contains is case-sensitive, so the query must alias them
                    ' exactly as DOB, Forename, FamilyName, Mobile, NationalID, LocalID, Gender,
                    ' Address, Title, EMail and WardID.
                    Dim columnNames As String() = Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetName(i)).ToArray

                    If reader.HasRows Then
                        EventLogger.WriteLog("Patient found!", {EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Information, ElmahConnectionString)
                        ' Only the first row is read; further matches are ignored.
                        reader.Read()

                        ' WardID is optional. Its trimmed value is mapped through
                        ' GetWardFromEprescribingId, and only a recognised ward sets
                        ' result.WardId.
                        If columnNames.Contains("WardID") AndAlso Not IsDBNull(reader.Item("WardID")) Then
                            Dim ward As PTSModels.Ward = db.GetWardFromEprescribingId(Trim(reader.Item("WardID")))
                            If Not IsNothing(ward) Then
                                result.WardId = ward.WardID
                            End If
                        End If

                        ' Each Show flag is copied onto the patient so the view knows which fields
                        ' apply. Values are read only when the flag is set, so hidden fields keep
                        ' their defaults even if the query returns them.
                        With thatpatient
                            .ShowDOB = PrescriptionType.ShowDOB
                            If PrescriptionType.ShowDOB = True Then

                                Try
                                    ' With no DOB column the date is today. A value CDate can't
                                    ' convert, such as a database null, gives Nothing.
                                    .DOB = If(columnNames.Contains("DOB"), CDate(reader.Item("DOB")), Date.Now.Date)
                                Catch ex As Exception
                                    .DOB = Nothing
                                End Try
                            End If

                            .ShowForename = PrescriptionType.ShowForename
                            .ShowFamilyname = PrescriptionType.ShowFamilyname
                            ' Missing name columns give ""; Trim removes surrounding spaces from
                            ' the stored text.
                            If PrescriptionType.ShowForename = True Then .Forename = If(columnNames.Contains("Forename"), Trim(reader.Item("Forename").ToString), "")
                            If PrescriptionType.ShowFamilyname = True Then .FamilyName = If(columnNames.Contains("FamilyName"), Trim(reader.Item("FamilyName").ToString), "")

                            .ShowMobile = PrescriptionType.ShowMobile
                            If PrescriptionType.ShowMobile = True Then
                                Try
                                    If columnNames.Contains("Mobile") Then
                                        ' Only numbers starting "07" are kept: one starting "07"
                                        ' is copied and one starting "01" gives "". A null Mobile
                                        ' value throws in the late-bound StartsWith, and the Catch
                                        ' also gives "".
                                        If reader.Item("Mobile").StartsWith("07") Then
                                            .Mobile = reader.Item("Mobile")
                                        Else
                                            .Mobile = ""
                                        End If
                                    Else
                                        .Mobile = ""
                                    End If

                                Catch ex As Exception
                                    .Mobile = ""
                                End Try
                            Else
                                .Mobile = ""
                            End If


                            .ShowNationalID = PrescriptionType.ShowNationalID
                            .ShowLocalID = PrescriptionType.ShowLocalID
                            .ShowGender = PrescriptionType.ShowGender
                            .ShowAddress = PrescriptionType.ShowAddress
                            .ShowTitle = PrescriptionType.ShowTitle
                            .ShowEMail = PrescriptionType.ShowEMail

                            If PrescriptionType.ShowNationalID = True Then .NationalID = If(columnNames.Contains("NationalID"), Trim(reader.Item("NationalID").ToString), "")
                            If PrescriptionType.ShowLocalID = True Then .LocalID = If(columnNames.Contains("LocalID"), Trim(reader.Item("LocalID").ToString), "")
                            ' Gender and Title integer codes are cast straight to the enums. A
                            ' null in either column makes CInt throw, which lands in the outer
                            ' Catch and returns the failure marker instead of the patient.
                            If PrescriptionType.ShowGender = True Then .Gender = If(columnNames.Contains("Gender"), CInt(reader.Item("Gender")), PTSModels.PatientViewModel.Genders.Unknown)
                            If PrescriptionType.ShowAddress = True Then .Address = If(columnNames.Contains("Address"), Trim(reader.Item("Address").ToString), "")
                            If PrescriptionType.ShowTitle = True Then

                                .Title = If(columnNames.Contains("Title"), CInt(reader.Item("Title")), PTSModels.PatientViewModel.Titles.Unknown)

                            End If
                            If PrescriptionType.ShowEMail = True Then .EMail = If(columnNames.Contains("EMail"), Trim(reader.Item("EMail").ToString), "")

                        End With


                        ' The patient is added once every field is set. The Return then runs the
                        ' Finally block, which closes the reader and the connection.
                        result.Patients.Add(thatpatient)

                        Return result

                    Else
                        'We haven't found this patient in the current DSN

                        If index < PASdsns.Count - 1 Then
                            ' Not found but DSNs remain: advance, close now, and restart the loop.
                            ' Finally also runs on Continue Do, and its state checks make the
                            ' second close do nothing.
                            EventLogger.WriteLog("Not found, trying next DSN entry...", {EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Information, ElmahConnectionString)
                            index += 1
                            ' *** If the result is empty, return a single patient telling the appropriate status ***

                            Try
                                If reader IsNot Nothing AndAlso reader.IsClosed = False Then reader.Close()
                                If PASCommand.Connection.State <> ConnectionState.Closed Then PASCommand.Connection.Close()
                            Catch ex As Exception

                            End Try
                            Continue Do

                        End If
                        ' Every DSN has been tried, so one placeholder patient with Forename
                        ' "Not", FamilyName "Found" and blanked shown IDs is returned. In ODBC
                        ' mode a miss therefore still yields one list entry rather than Nothing.
                        With thatpatient
                            .FamilyName = "Found"
                            .Forename = "Not"
                            If PrescriptionType.ShowNationalID Then .NationalID = ""
                            If PrescriptionType.ShowLocalID Then .LocalID = ""
                        End With

                        result.Patients.Add(thatpatient)

                        Return result

                    End If

                Catch ex As Exception
                    ' Any error, such as a bad connection string, a failed query or a failed
                    ' conversion, is logged at both levels and ends the search with a marker
                    ' patient.
                    EventLogger.WriteLog(ex.Message, {EventLogger.LoggingLevel.verboseToElmah, EventLogger.LoggingLevel.minimalToElmah}, EventLogEntryType.Error, ElmahConnectionString)
                    With thatpatient
                        ' "XXXXXX" is set only when local IDs are shown, so the marker fills the
                        ' same field a real result would.
                        If PrescriptionType.ShowLocalID Then .LocalID = "XXXXXX"
                        Try
                            .FamilyName = "**Patient Lookup Failed**"
                        Catch ex2 As Exception
                            .FamilyName = IIf(ex.Message.Contains("ODBC"), "ODBC Error", "Other Error")
                        End Try

                    End With

                    result.Patients.Add(thatpatient)

                    Return result

                Finally
                    Try
                        If reader IsNot Nothing AndAlso reader.IsClosed = False Then reader.Close()
                        ' PASCommand can still be unassigned if building the connection threw on
                        ' the first pass. The resulting error is swallowed by the empty Catch.
                        If PASCommand.Connection.State <> ConnectionState.Closed Then PASCommand.Connection.Close()

                    Catch ex As Exception

                    End Try
                End Try
            Loop

        End Using

        ' *** Use some random code to randomize the patient details
RandomLookupplease:
        ' Demo mode: a random name and gender, with fixed values for the other fields.
        EventLogger.WriteLog("Generating Random name", {EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Information, ElmahConnectionString)
        Dim names1() As String = New String() {"Oliver", "Jack", "Thomas", "Joshua", "Charlie", "Harry", "Nathanial", "James", "Steve", "Andrew", "Aneesh", "Dominic"}
        Dim names2() As String = New String() {"Isabelle", "Lily", "Emily", "Sophie", "Chloe", "Rhianne", "Jasmine", "Ramandeep", "Tahira"}
        Dim surnames() As String = New String() {"Smith", "Jones", "Patel", "Brown", "Williams", "Singh", "Taylor", "Davies", "Wilson", "Evans", "Roberts", "Johnson"}
        Dim aforename As String = ""
        Dim aSurname As String = ""
        Dim mygender As PTSModels.PatientViewModel.Genders

        Randomize()

        ' Rnd returns values from 0 up to but not including 1, so Floor(2 * Rnd) + 1 is 1 or 2.
        ' For example 0.73 gives Floor(1.46) + 1 = 2, which selects female.
        Dim aNumber As Integer = Math.Floor((2 - 1 + 1) * Rnd()) + 1

        If aNumber = 1 Then
            mygender = PTSModels.PatientViewModel.Genders.Male
            ' Floor(7 * Rnd) gives 0 to 6, so forenames come only from the first seven entries of
            ' either array.
            aforename = names1(Math.Floor((6 - 0 + 1) * Rnd()) + 0)
        Else
            mygender = PTSModels.PatientViewModel.Genders.Female
            aforename = names2(Math.Floor((6 - 0 + 1) * Rnd()) + 0)
        End If

        ' Floor(10 * Rnd) gives 0 to 9, so surnames come from the first ten entries.
        aSurname = surnames(Math.Floor((9 - 0 + 1) * Rnd()) + 0)

        result = New PTSModels.BookingInViewModel
        ' PatientID was cleaned earlier, so "abcdefg" or "ABC DEFG" also becomes "ABCDEFG" here
        ' and returns Nothing, giving demo mode a way to produce a not-found result.
        If PatientID = "ABCDEFG" Then
            Return Nothing
        End If

        result = New PTSModels.BookingInViewModel

        result.Patients = New List(Of PTSModels.PatientViewModel)

        With thatpatient
            .FamilyName = aSurname
            .Forename = aforename

            ' The If branch fills both IDs and the item counts. The Else branch fills only the
            ' fields the settings show.
            If IsNothing(PrescriptionType) Then
                .NoOfItems = 1
                .NoOfItemsDispensed = 1
                ' The looked-up ID goes into the field of its own type, and a fixed dummy number
                ' fills the other.
                .LocalID = IIf(PatientIDType = PatientIdTypes.Local, PatientID, "12345")
                .NationalID = IIf(PatientIDType = PatientIdTypes.National, PatientID, "999 999 9468")
            Else

                ' Item counts are preset to 1 only for prescription types that take no drugs.
                If PrescriptionType.ShowDrugs = PTSModels.PrescriptionType.DrugEntry.NoDrug Then
                    .NoOfItems = 1
                    .NoOfItemsDispensed = 1
                End If

                If PrescriptionType.ShowDOB = True Then .DOB = New DateTime(1971, 3, 20)
                If PrescriptionType.ShowGender = True Then .Gender = mygender

                ' *** These are the patient's ID.  If it is a local lookup then the PatientID has to go into the localID otherwise
                ' *** a dummy national number will be used.
                If PrescriptionType.ShowLocalID = True Then .LocalID = IIf(PatientIDType = PatientIdTypes.Local, PatientID, "12345")
                If PrescriptionType.ShowNationalID = True Then .NationalID = IIf(PatientIDType = PatientIdTypes.National, PatientID, "999 999 9468")

                If PrescriptionType.ShowEMail = True Then .EMail = aforename & "." & aSurname & "@email.com"
                If PrescriptionType.ShowMobile = True Then .Mobile = "07111112233"
                ' The title follows the random gender: female gives MS, and anything else gives
                ' MR.
                If PrescriptionType.ShowTitle = True Then .Title = IIf(mygender = PTSModels.PatientViewModel.Genders.Female, PTSModels.PatientViewModel.Titles.MS, PTSModels.PatientViewModel.Titles.MR)
                If PrescriptionType.ShowAddress = True Then .Address = "1 Sample House, High Street, Testington, Testershire, TE5 7NG"

            End If

        End With


        result.Patients.Add(thatpatient)

        Return result
        ' *** The following code uses the NHAPITOOLS extension to query the PDS over HL7.
HL7Lookup:

        ' Entries after "HL7" are the servers. For example "HL7" followed by two host;port entries
        ' queries two servers, in that order.
        Dim HL7Models As List(Of String) = New List(Of String)

        For index = 1 To PASdsns.Count - 1
            HL7Models.Add(PASdsns(index))
        Next

        ' Every server is queried, not just until the first hit. Each successful reply adds one
        ' patient, so Patients may hold several entries, or none if every server fails.
        result.Patients = New List(Of PTSModels.PatientViewModel)

        Try
            Using db As New PTSModels.ApplicationDbContext
                Dim messageParser As PipeParser = New PipeParser

                ' *** loop through the further entries of the PASDSNS setting - these are HL7 system addresses (host;port)

                For Each PDSMLLPserver As String In HL7Models

                    ' A fresh patient per server stops fields from one reply carrying over into
                    ' the next server's entry.
                    thatpatient = New PTSModels.PatientViewModel
                    Dim HL7Machine As SimpleMLLPClient

                    Try
                        ' The entry is split on ";" into host and port, and messages are sent as
                        ' ASCII. A missing or non-numeric port throws, and the per-server Catch
                        ' skips that server.
                        HL7Machine = New SimpleMLLPClient(PDSMLLPserver.Split(";")(0), CInt(PDSMLLPserver.Split(";")(1)), System.Text.Encoding.ASCII)

                        ' In HL7 mode LOCALIDQRY and NATIDQRY hold identifier type codes, not SQL.
                        ' The code for the chosen type goes into the outgoing QBP_Q21 message
                        ' along with the cleaned ID, and both codes are used to pick identifiers
                        ' out of PID-3 in the reply.
                        Dim localidquery As String = db.GetAppSetting("LOCALIDQRY")
                        Dim natidquery As String = db.GetAppSetting("NATIDQRY")
                        Dim MLLPparser As New PipeParser

                        Dim outMessage As IMessage = CreateMessage("QBP_Q21", "PAS", PatientID, If(PatientIDType = PatientIdTypes.Local, localidquery, natidquery), "2.4")

                        ' The full encoded message is logged before sending and again on receipt,
                        ' to file and Elmah at verbose level.
                        EventLogger.WriteLog("Sending: " & MLLPparser.Encode(outMessage), {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Information, ElmahConnectionString)
                        Dim inmessage = HL7Machine.SendHL7Message(outMessage)

                        EventLogger.WriteLog("Received: " & MLLPparser.Encode(inmessage), {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Information, ElmahConnectionString)
                        Dim PIDsegment As NHapi.Model.V24.Segment.PID = Nothing
                        Dim PIDsegment2 As NHapi.Model.V25.Segment.PID = Nothing

                        Try

                            ' The reply is first treated as a v2.4 RSP_K21. If it is anything else
                            ' the cast throws, and the v2.5 form is tried using its first
                            ' QUERY_RESPONSE. If both fail, the error reaches the per-server Catch
                            ' and no patient is added.
                            PIDsegment = CType(inmessage, NHapi.Model.V24.Message.RSP_K21).QUERY_RESPONSE.PID
                            PIDsegment2 = Nothing
                        Catch ex As Exception
                            PIDsegment = Nothing
                            PIDsegment2 = CType(inmessage, NHapi.Model.V25.Message.RSP_K21).QUERY_RESPONSEs(0).PID
                        End Try


                        ' Exactly one of the two segments is set; a Nothing PIDsegment2 means the
                        ' v2.4 reply was read.
                        If IsNothing(PIDsegment2) Then

                            Try

                                ' Both IDs are read when the local flag is on, and again when the
                                ' national flag is on, so either flag fills both. FirstOrDefault
                                ' gives Nothing when no identifier carries the code, and reading
                                ' .ID then throws. The error is logged, and the remaining read in
                                ' the same block is skipped.
                                If PrescriptionType.ShowLocalID = True Then
                                    thatpatient.LocalID = PIDsegment.GetPatientIdentifierList.FirstOrDefault(
                                Function(x As CX) x.IdentifierTypeCode.Value = localidquery).ID.Value
                                    thatpatient.NationalID = PIDsegment.GetPatientIdentifierList.FirstOrDefault(
                                Function(x As CX) x.IdentifierTypeCode.Value = natidquery).ID.Value
                                End If


                            Catch ex As Exception
                                EventLogger.WriteLog("Error parsing LocalID: " & ex.Message, {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Error, ElmahConnectionString)
                            End Try

                            Try

                                If PrescriptionType.ShowNationalID = True Then
                                    thatpatient.NationalID = PIDsegment.GetPatientIdentifierList.FirstOrDefault(
                               Function(x As CX) x.IdentifierTypeCode.Value = natidquery).ID.Value
                                    thatpatient.LocalID = PIDsegment.GetPatientIdentifierList.FirstOrDefault(
                               Function(x As CX) x.IdentifierTypeCode.Value = localidquery).ID.Value
                                End If


                            Catch ex As Exception
                                EventLogger.WriteLog("Error parsing NationalID: " & ex.Message, {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Error, ElmahConnectionString)
                            End Try

                            Try
                                ' DOB is read from PID-7 through GetAsDate. A missing or malformed
                                ' value is logged and DOB is left unset.
                                If PrescriptionType.ShowDOB = True Then thatpatient.DOB = PIDsegment.DateTimeOfBirth.TimeOfAnEvent.GetAsDate
                            Catch ex As Exception
                                EventLogger.WriteLog("Error parsing DOB: " & ex.Message, {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Error, ElmahConnectionString)
                            End Try


                            ' The name reads have no Try of their own. An empty PID-5 throws into
                            ' the per-server Catch and this server's patient is dropped entirely.
                            If PrescriptionType.ShowForename = True Then thatpatient.Forename = PIDsegment.GetPatientName(0).GivenName.Value

                            If PrescriptionType.ShowFamilyname = True Then thatpatient.FamilyName = PIDsegment.GetPatientName(0).FamilyName.Surname.Value

                            If PrescriptionType.ShowAddress = True Then
                                Try
                                    Dim myaddresslist As List(Of String) = New List(Of String)

                                    ' The address comes from the first PID-11 repetition: the
                                    ' street line first, then each component that casts to ST.
                                    ' Components of other types fail the cast and are skipped
                                    ' silently. The parts are joined with ", ".
                                    If IsNothing(PIDsegment.GetPatientAddress()(0)) = False Then
                                        If (PIDsegment.GetPatientAddress()(0).StreetAddress.StreetOrMailingAddress.Value).ToString <> "" Then myaddresslist.Add(PIDsegment.GetPatientAddress()(0).StreetAddress.StreetOrMailingAddress.Value.ToString)
                                        For Each item As NHapi.Base.Model.IType In PIDsegment.GetPatientAddress()(0).Components
                                            Try
                                                myaddresslist.Add(DirectCast(item, NHapi.Model.V24.Datatype.ST).Value.ToString)
                                            Catch ex As Exception

                                            End Try
                                        Next

                                        thatpatient.Address = String.Join(", ", myaddresslist)
                                    End If

                                Catch ex As Exception
                                    EventLogger.WriteLog("Error parsing Address: " & ex.Message, {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Error, ElmahConnectionString)
                                End Try
                            End If


                            If PrescriptionType.ShowEMail = True Then
                                Try
                                    ' Email is taken from the PID-13 home-phone repetitions: the
                                    ' first whose Get9999999X99999CAnyText value contains "@"
                                    ' wins.
                                    For Each myitem As NHapi.Model.V24.Datatype.XTN In PIDsegment.GetPhoneNumberHomeRecords

                                        If myitem.Get9999999X99999CAnyText.Value.Contains("@") = True Then
                                            thatpatient.EMail = myitem.Get9999999X99999CAnyText.Value
                                            Exit For
                                        End If

                                    Next

                                Catch ex As Exception
                                    EventLogger.WriteLog("Error parsing EMail: " & ex.Message, {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Error, ElmahConnectionString)
                                End Try
                            End If

                            If PrescriptionType.ShowMobile = True Then

                                Try
                                    ' This log line reads the first PID-13 repetition directly. If
                                    ' there is none it throws, and the search below is skipped,
                                    ' leaving Mobile unset.
                                    EventLogger.WriteLog("Trying to read Mobile: " & DirectCast(PIDsegment.GetField(13)(0), NHapi.Model.V24.Datatype.XTN).Get9999999X99999CAnyText.Value, {EventLogger.LoggingLevel.verboseToFile}, EventLogEntryType.Information, ElmahConnectionString)
                                    For Each myitem As NHapi.Model.V24.Datatype.XTN In PIDsegment.GetPhoneNumberHomeRecords

                                        ' Same rule as the ODBC path: the first home number
                                        ' starting "07" is taken as the mobile.
                                        If myitem.Get9999999X99999CAnyText.Value.StartsWith("07") = True Then
                                            thatpatient.Mobile = myitem.Get9999999X99999CAnyText.Value

                                            Exit For
                                        End If

                                    Next

                                Catch ex As Exception
                                    EventLogger.WriteLog("Error parsing Mobile: " & ex.Message, {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Error, ElmahConnectionString)
                                End Try
                            End If

                            ' ------------------------------------------------------------ 27/11/18 - pull in title if available
                            If PrescriptionType.ShowTitle = True Then
                                Try
                                    ' The prefix is compared in upper case: "Mrs" gives MRS, "Dr"
                                    ' gives Other, and any other or missing prefix gives Unknown.
                                    Select Case PIDsegment.GetPatientName(0).PrefixEgDR.Value.ToUpper
                                        Case "MR"
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.MR
                                        Case "MISS"
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.MISS
                                        Case "MRS"
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.MRS
                                        Case "MS"
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.MS
                                        Case "DR"
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.Other

                                        Case "MSTR"
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.Master
                                        Case "MX"
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.MX
                                        Case Else
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.Unknown
                                    End Select
                                Catch ex As Exception
                                    thatpatient.Title = PTSModels.PatientViewModel.Titles.Unknown
                                End Try

                            End If

                            ' ------------------------------------------------------------ 03/11/19 - pull in Gender if available
                            If PrescriptionType.ShowGender = True Then
                                Try
                                    ' Only "1" and "2" are recognised; any other code, such as "M"
                                    ' or "F", gives Unknown.
                                    Select Case PIDsegment.AdministrativeSex.Value
                                        Case "1" 'Male
                                            thatpatient.Gender = PTSModels.PatientViewModel.Genders.Male
                                        Case "2"
                                            thatpatient.Gender = PTSModels.PatientViewModel.Genders.Female
                                        Case Else
                                            thatpatient.Gender = PTSModels.PatientViewModel.Genders.Unknown
                                    End Select
                                Catch ex As Exception
                                    thatpatient.Gender = PTSModels.PatientViewModel.Genders.Unknown
                                End Try

                            End If


                            ' The patient is added only if every earlier step finished without an
                            ' uncaught error. The connection to this server is then closed.
                            result.Patients.Add(thatpatient)

                            HL7Machine.Disconnect()
                        Else

                            ' v2.5 only: a local code of "@PID.3.1" is replaced by "TrustNo"
                            ' before matching. localidquery is read again for each server, so the
                            ' change affects only this reply.
                            If localidquery = "@PID.3.1" Then
                                localidquery = "TrustNo"

                            End If

                            Try

                                If PrescriptionType.ShowLocalID = True Then
                                    ' v2.5 identifiers expose IDNumber rather than ID. The
                                    ' read-both logic and error handling are the same as in the
                                    ' v2.4 branch.
                                    thatpatient.LocalID = PIDsegment2.GetPatientIdentifierList.FirstOrDefault(
                                    Function(x As NHapi.Model.V25.Datatype.CX) x.IdentifierTypeCode.Value = localidquery).IDNumber.Value
                                    thatpatient.NationalID = PIDsegment2.GetPatientIdentifierList.FirstOrDefault(
                                    Function(x As NHapi.Model.V25.Datatype.CX) x.IdentifierTypeCode.Value = natidquery).IDNumber.Value

                                End If


                            Catch ex As Exception
                                EventLogger.WriteLog("Error parsing LocalID: " & ex.Message, {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Error, ElmahConnectionString)
                            End Try

                            Try

                                If PrescriptionType.ShowNationalID = True Then

                                    thatpatient.NationalID = PIDsegment2.GetPatientIdentifierList.FirstOrDefault(
                                    Function(x As NHapi.Model.V25.Datatype.CX) x.IdentifierTypeCode.Value = natidquery).IDNumber.Value
                                    thatpatient.LocalID = PIDsegment2.GetPatientIdentifierList.FirstOrDefault(
                                    Function(x As NHapi.Model.V25.Datatype.CX) x.IdentifierTypeCode.Value = localidquery).IDNumber.Value

                                End If

                            Catch ex As Exception
                                EventLogger.WriteLog("Error parsing NationalID: " & ex.Message, {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Error, ElmahConnectionString)
                            End Try

                            Try
                                ' The v2.5 birth date is read through the Time component rather
                                ' than TimeOfAnEvent.
                                If PrescriptionType.ShowDOB = True Then thatpatient.DOB = PIDsegment2.DateTimeOfBirth.Time.GetAsDate
                            Catch ex As Exception
                                EventLogger.WriteLog("Error parsing DOB: " & ex.Message, {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Error, ElmahConnectionString)
                            End Try
                            If PrescriptionType.ShowForename = True Then thatpatient.Forename = PIDsegment2.GetPatientName(0).GivenName.Value
                            If PrescriptionType.ShowFamilyname = True Then thatpatient.FamilyName = PIDsegment2.GetPatientName(0).FamilyName.Surname.Value

                            If PrescriptionType.ShowAddress = True Then
                                Try
                                    Dim myaddresslist As List(Of String) = New List(Of String)
                                    If IsNothing(PIDsegment2.GetPatientAddress()(0)) = False Then
                                        If (PIDsegment2.GetPatientAddress()(0).StreetAddress.StreetOrMailingAddress.Value).ToString <> "" Then myaddresslist.Add(PIDsegment2.GetPatientAddress()(0).StreetAddress.StreetOrMailingAddress.Value.ToString)

                                        For Each item As NHapi.Base.Model.IType In PIDsegment2.GetPatientAddress()(0).Components
                                            Try
                                                myaddresslist.Add(DirectCast(item, NHapi.Model.V25.Datatype.ST).Value.ToString)
                                            Catch ex As Exception

                                            End Try
                                        Next

                                        thatpatient.Address = String.Join(", ", myaddresslist)
                                    End If

                                Catch ex As Exception
                                    EventLogger.WriteLog("Error parsing Address: " & ex.Message, {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Error, ElmahConnectionString)
                                End Try
                            End If


                            If PrescriptionType.ShowEMail = True Then
                                Try
                                    ' v2.5 XTN has a separate EmailAddress component, which is
                                    ' searched for "@".
                                    For Each myitem In PIDsegment2.GetPhoneNumberHome

                                        If myitem.EmailAddress.Value.Contains("@") = True Then
                                            thatpatient.EMail = myitem.EmailAddress.Value
                                            Exit For
                                        End If

                                    Next

                                Catch ex As Exception
                                    EventLogger.WriteLog("Error parsing EMail: " & ex.Message, {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Error, ElmahConnectionString)
                                End Try
                            End If

                            If PrescriptionType.ShowMobile = True Then

                                Try
                                    EventLogger.WriteLog("Trying to read Mobile", {EventLogger.LoggingLevel.verboseToFile}, EventLogEntryType.Information, ElmahConnectionString)
                                    ' v2.5 reads the TelephoneNumber component. There is no
                                    ' initial read here that could skip the search.
                                    For Each myitem In PIDsegment2.GetPhoneNumberHome

                                        If myitem.TelephoneNumber.Value.StartsWith("07") = True Then
                                            thatpatient.Mobile = myitem.TelephoneNumber.Value

                                            Exit For
                                        End If

                                    Next

                                Catch ex As Exception
                                    EventLogger.WriteLog("Error parsing Mobile: " & ex.Message, {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Error, ElmahConnectionString)
                                End Try
                            End If

                            ' ------------------------------------------------------------ 27/11/18 - pull in title if available
                            If PrescriptionType.ShowTitle = True Then
                                Try
                                    Select Case PIDsegment2.GetPatientName(0).PrefixEgDR.Value.ToUpper
                                        Case "MR"
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.MR
                                        Case "MISS"
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.MISS
                                        Case "MRS"
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.MRS
                                        Case "MS"
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.MS
                                        Case "DR"
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.Other

                                        Case "MSTR"
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.Master
                                        Case "MX"
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.MX
                                        Case Else
                                            thatpatient.Title = PTSModels.PatientViewModel.Titles.Unknown
                                    End Select
                                Catch ex As Exception
                                    thatpatient.Title = PTSModels.PatientViewModel.Titles.Unknown
                                End Try

                            End If

                            ' ------------------------------------------------------------ 03/11/19 - pull in Gender if available
                            If PrescriptionType.ShowGender = True Then
                                Try
                                    Select Case PIDsegment2.AdministrativeSex.Value
                                        Case "1" 'Male
                                            thatpatient.Gender = PTSModels.PatientViewModel.Genders.Male
                                        Case "2"
                                            thatpatient.Gender = PTSModels.PatientViewModel.Genders.Female
                                        Case Else
                                            thatpatient.Gender = PTSModels.PatientViewModel.Genders.Unknown
                                    End Select
                                Catch ex As Exception
                                    thatpatient.Gender = PTSModels.PatientViewModel.Genders.Unknown
                                End Try

                            End If

                            result.Patients.Add(thatpatient)

                            HL7Machine.Disconnect()
                        End If
                    Catch ex As Exception
                        ' Per-server failure: the error is logged and a disconnect attempted. If
                        ' HL7Machine was never assigned, Disconnect throws and is swallowed, and
                        ' the loop moves on to the next server.
                        Try
                            EventLogger.WriteLog(ex.Message, {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Error, ElmahConnectionString)
                            HL7Machine.Disconnect()
                        Catch ex2 As Exception
                        End Try

                    End Try

                Next
                ' Returns after every server has been tried, with whatever patients were
                ' collected.
                Return result

            End Using

        Catch ex As Exception
            ' Errors outside the per-server handler, such as failing to create the db context, are
            ' logged here. The function then ends without a Return and yields Nothing.
            Try
                EventLogger.WriteLog(ex.Message, {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Error, ElmahConnectionString)
            Catch ex2 As Exception
            End Try

        End Try


    End Function
    ''' <summary>
    ''' Finds one patient by name and date of birth using the NAMEQRY setting and returns a
    ''' PatientViewModel with every column the query supplies, without regard to display settings.
    ''' Returns Nothing for NONE, for HL7, when no DSN matches, or on any error; DEMO echoes the
    ''' names back.
    ''' </summary>
    Public Shared Function GetPatientFromNameAndDOB(forename As String, familyname As String, DOB As Date, ElmahConnectionString As String) As PTSModels.PatientViewModel

        Dim thatpatient As New PTSModels.PatientViewModel
        Dim reader As Odbc.OdbcDataReader = Nothing
        Dim PASCommand As Odbc.OdbcCommand
        Dim PASdsns() As String

        Using db As New PTSModels.ApplicationDbContext

            PASdsns = db.GetAppSetting("PASDSNS").Split(",")
            Dim index As Integer = 0
            If PASdsns(0) = "NONE" Then
                Return Nothing
            ElseIf PASdsns(0) = "DEMO" Then
                GoTo RandomLookupplease
            ElseIf PASdsns(0) = "HL7" Then
                GoTo HL7Lookup
            End If

            Dim parameterValues As New List(Of String)
            ' NAMEQRY may use {FORENAME}, {FAMILYNAME} and {DOB}. Nothing names are bound as "".
            ' DOB is bound as yyyy-MM-dd text with a four-digit year. The names are not cleaned or
            ' case-changed, so any case handling has to live in NAMEQRY.
            Dim sqlp = BindTemplate(db.GetAppSetting("NAMEQRY"),
                                    New Dictionary(Of String, String) From {{"FORENAME", If(forename, "")}, {"FAMILYNAME", If(familyname, "")}, {"DOB", DOB.ToString("yyyy-MM-dd")}},
                                    parameterValues)

            ' Same DSN loop as GetPatientDetails, except that a miss in the last DSN and an error
            ' both return Nothing instead of a marker patient.
            Do
                EventLogger.WriteLog("Attempting lookup on connection: " & PASdsns(index), {EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Information, ElmahConnectionString)
                Try
                    Dim aConnection As New Odbc.OdbcConnection(PASdsns(index))
                    PASCommand = New Odbc.OdbcCommand(sqlp, aConnection)
                    For p As Integer = 0 To parameterValues.Count - 1
                        PASCommand.Parameters.AddWithValue("@p" & p, parameterValues(p))
                    Next

                    reader = Nothing
                    PASCommand.Connection.Open()
                    reader = PASCommand.ExecuteReader()
                    ' The same case-sensitive column aliases as GetPatientDetails apply.
                    Dim columnNames As String() = Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader.GetName(i)).ToArray

                    If reader.HasRows Then
                        EventLogger.WriteLog("Patient found!", {EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Information, ElmahConnectionString)
                        ' Only the first matching row is used.
                        reader.Read()

                        With thatpatient
                            Try
                                ' With no DOB column the date is today; an unconvertible value
                                ' gives Nothing.
                                .DOB = If(columnNames.Contains("DOB"), CDate(reader.Item("DOB")), Date.Now.Date)
                            Catch
                                .DOB = Nothing
                            End Try
                            .Forename = If(columnNames.Contains("Forename"), Trim(reader.Item("Forename").ToString), "")
                            .FamilyName = If(columnNames.Contains("FamilyName"), Trim(reader.Item("FamilyName").ToString), "")

                            Try
                                If columnNames.Contains("Mobile") Then
                                    If reader.Item("Mobile").StartsWith("07") Then
                                        .Mobile = reader.Item("Mobile")
                                    Else
                                        .Mobile = ""
                                    End If
                                Else
                                    .Mobile = ""
                                End If

                            Catch ex As Exception
                                .Mobile = ""
                            End Try

                            .NationalID = If(columnNames.Contains("NationalID"), Trim(reader.Item("NationalID").ToString), "")
                            .LocalID = If(columnNames.Contains("LocalID"), Trim(reader.Item("LocalID").ToString), "")

                            ' Every field is filled whatever the settings. A null Gender or Title
                            ' makes CInt throw into the Catch below, and the method returns
                            ' Nothing.
                            .Gender = If(columnNames.Contains("Gender"), CInt(reader.Item("Gender")), PTSModels.PatientViewModel.Genders.Unknown)
                            .Address = If(columnNames.Contains("Address"), Trim(reader.Item("Address").ToString), "")
                            .Title = If(columnNames.Contains("Title"), CInt(reader.Item("Title")), PTSModels.PatientViewModel.Titles.Unknown)
                            .EMail = If(columnNames.Contains("EMail"), Trim(reader.Item("EMail").ToString), "")
                        End With

                        ' Return runs the Finally block, which closes the reader and the
                        ' connection.
                        Return thatpatient

                    Else
                        'We haven't found this patient in the current DSN

                        If index < PASdsns.Count - 1 Then
                            ' Not found but DSNs remain: advance, close, and retry. The Finally's
                            ' state checks make the repeat close do nothing.
                            EventLogger.WriteLog("Not found, trying next DSN entry...", {EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Information, ElmahConnectionString)
                            index += 1

                            Try
                                If reader IsNot Nothing AndAlso reader.IsClosed = False Then reader.Close()
                                If PASCommand.Connection.State <> ConnectionState.Closed Then PASCommand.Connection.Close()
                            Catch
                            End Try
                            Continue Do
                        End If

                        ' No DSN had a match.
                        Return Nothing
                    End If

                Catch ex As Exception
                    EventLogger.WriteLog(ex.Message, {EventLogger.LoggingLevel.verboseToElmah, EventLogger.LoggingLevel.minimalToElmah}, EventLogEntryType.Error, ElmahConnectionString)
                    Return Nothing
                Finally
                    Try
                        If reader IsNot Nothing AndAlso reader.IsClosed = False Then reader.Close()
                        ' PASCommand can still be unassigned if the connection couldn't be built;
                        ' that error is swallowed here.
                        If PASCommand.Connection.State <> ConnectionState.Closed Then PASCommand.Connection.Close()
                    Catch ex As Exception
                    End Try
                End Try
            Loop

        End Using

        ' *** Use some random code to randomize the patient details
RandomLookupplease:
        ' Demo mode echoes the given names with fixed details. Only a forename of exactly
        ' "ABCDEFG", case-sensitive and uncleaned, returns Nothing.
        EventLogger.WriteLog("Generating Random patient details", {EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Information, ElmahConnectionString)

        If forename = "ABCDEFG" Then
            Return Nothing
        End If

        Randomize()

        With thatpatient
            .FamilyName = familyname
            .Forename = forename
            .LocalID = "12345"
            .NationalID = "999 999 9468"
            ' The email is built from the raw names: forename, a dot, family name, then a fixed
            ' domain.
            .EMail = forename & "." & familyname & "@email.com"
            .Mobile = "07111112233"
            .Title = PTSModels.PatientViewModel.Titles.Unknown
            .Address = "1 Sample House, High Street, Testington, Testershire, TE5 7NG"
            .DOB = New DateTime(1971, 3, 20)
            .Gender = PTSModels.PatientViewModel.Genders.Unknown
        End With

        Return thatpatient

' HL7 mode offers no name search, so this path always returns Nothing.
HL7Lookup:

        Dim HL7Models As List(Of String) = New List(Of String)

        For index = 1 To PASdsns.Count - 1
            HL7Models.Add(PASdsns(index))
        Next

        Try

            Return Nothing

        Catch ex As Exception
            Try
                EventLogger.WriteLog(ex.Message, {EventLogger.LoggingLevel.verboseToFile, EventLogger.LoggingLevel.verboseToElmah}, EventLogEntryType.Error, "")
            Catch ex2 As Exception
            End Try
        End Try


    End Function


End Class
