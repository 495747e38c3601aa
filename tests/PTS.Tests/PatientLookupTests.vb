Imports System.Net.Sockets
Imports PTSPatientLookup

''' <summary>
''' Starts the stand-ins the patient look-up reads: loads the PAS database (stubs/PAS/pas.sql) and starts the HL7 peer
''' (stubs/HL7Peer) on 127.0.0.1:2575 when nothing answers there; a peer started here is stopped when the tests end.
''' </summary>
Friend Module StandIns
    ''' <summary>
    ''' Shared by every test in the process, so the database load and the peer start run only once.
    ''' </summary>
    Private ready As Boolean

    Sub Ensure()
        If ready Then Return
        ' Pipes the PAS script into the mysql client through bash. A non-zero exit fails the
        ' calling test before the peer is probed.
        Dim load = Process.Start(New ProcessStartInfo("bash", "-c ""mysql < '" & IO.Path.Combine(DatabaseFixture.Root, "stubs", "PAS", "pas.sql") & "'""") With {.UseShellExecute = False})
        load.WaitForExit()
        Assert.Equal(0, load.ExitCode)
        Try
            ' If the connection succeeds, a peer already listens on the port, so none is started.
            Using New TcpClient("127.0.0.1", 2575)
            End Using
        Catch ex As SocketException
            ' Reached only when the connection is refused. The peer is given the port and a log
            ' file in the temp folder.
            Dim peer = Process.Start(New ProcessStartInfo("mono", """" & IO.Path.Combine(DatabaseFixture.Root, "stubs", "HL7Peer", "bin", "Debug", "net48", "HL7Peer.exe") & """ 2575 """ & IO.Path.Combine(IO.Path.GetTempPath, "hl7peer-tests.log") & """") With {.UseShellExecute = False})
            ' The kill is tied to process exit, so the peer outlives each test but not the test
            ' run.
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub() If Not peer.HasExited Then peer.Kill()
            ' Gives the new peer time to start listening before the first lookup.
            Threading.Thread.Sleep(2000)
        End Try
        ' Actions read ConnectionStrings("DefaultConnection"), which the tests' web-style configuration does not hold.
        DatabaseFixture.SignIn(DatabaseFixture.AdminId)
        Dim strings = Configuration.ConfigurationManager.ConnectionStrings
        ' The entry is added only once; a later call finds it and skips this block.
        If strings("DefaultConnection") Is Nothing Then
            ' ConfigurationManager's connection strings are read-only once loaded. Clearing every
            ' non-public Boolean instance field of ConfigurationElement whose name contains
            ' "readonly" lets Add accept the new entry.
            For Each f In GetType(Configuration.ConfigurationElement).GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Where(Function(x) x.FieldType Is GetType(Boolean) AndAlso x.Name.ToLower.Contains("readonly"))
                f.SetValue(strings, False)
            Next
            ' The value is taken from the first connectionString attribute found in the web.config
            ' beside the test assembly.
            strings.Add(New Configuration.ConnectionStringSettings("DefaultConnection", Text.RegularExpressions.Regex.Match(IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "web.config")), "connectionString=""([^""]*)""").Groups(1).Value))
        End If
        ' Set last, so if an assertion above fails it stays false and the next test tries again.
        ready = True
    End Sub

    ''' <summary>The PASDSNS value that reads the PAS stand-in over ODBC (the seeded queries read its tables).</summary>
    Friend ReadOnly Odbc As New Dictionary(Of String, String) From {{"PASDSNS", "Driver={MariaDB Unicode};Server=127.0.0.1;Port=3306;Database=JAC;User=pas;Password=pas"}}
End Module

''' <summary>Sets AppSettings rows for a test and puts the old values back when disposed.</summary>
Friend Class SettingsScope
    Implements IDisposable
    ''' <summary>
    ''' The values the rows held before the scope began; Dispose writes them back.
    ''' </summary>
    Private ReadOnly old As Dictionary(Of String, String)

    Sub New(values As Dictionary(Of String, String))
        old = Apply(values)
    End Sub

    ''' <summary>
    ''' Every key must name an existing AppSettings row, because Find returns Nothing for a missing
    ''' one and the next line then throws. SaveChanges comes after the loop, so a failure writes
    ''' nothing. The result holds each key's previous value, so applying it undoes the call.
    ''' </summary>
    Private Shared Function Apply(values As Dictionary(Of String, String)) As Dictionary(Of String, String)
        Dim was As New Dictionary(Of String, String)
        Using db As New ApplicationDbContext
            For Each v In values
                Dim row = db.AppSettings.Find(v.Key)
                was(v.Key) = row.Value
                row.Value = v.Value
            Next
            db.SaveChanges()
        End Using
        Return was
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Restores the rows by applying the saved values in the same way.
        Apply(old)
    End Sub
End Class

<Collection("Database")>
Public Class PatientLookupTests
    ''' <summary>
    ''' Every Show flag is on, so the lookups fill each field the tests read.
    ''' </summary>
    Private Shared ReadOnly Discharge As New PrescriptionType With {.ShowNationalID = True, .ShowLocalID = True, .ShowForename = True, .ShowFamilyname = True, .ShowDOB = True, .ShowGender = True, .ShowTitle = True, .ShowAddress = True, .ShowMobile = True, .ShowEMail = True}

    Public Sub New()
        StandIns.Ensure()
        DatabaseFixture.SignIn(DatabaseFixture.AdminId) ' the test database is configured for a web request
    End Sub

    <Fact>
    Public Sub OdbcModeReadsThePasDatabase()
        Using New SettingsScope(StandIns.Odbc)
            ' The national ID is given with spaces and is still found.
            Dim p = PatientLookup.GetPatientDetails("943 476 5919", PatientLookup.PatientIdTypes.National, Discharge)
            Assert.Equal({"Archer", "Alice", "H100001", "07700900001"}, {p.Patients(0).FamilyName, p.Patients(0).Forename, p.Patients(0).LocalID, p.Patients(0).Mobile})
            Assert.Equal(New Date(1950, 4, 12), p.Patients(0).DOB.Value)
            Assert.Equal(PatientViewModel.Titles.Mrs, p.Patients(0).Title)
            Assert.Equal(1, p.WardId)
            ' A lower-case local ID also finds the patient.
            Assert.Equal("9434765870", PatientLookup.GetPatientDetails("h200002", PatientLookup.PatientIdTypes.Local, Discharge).Patients(0).NationalID)
            ' An unknown ID gives a placeholder patient rather than Nothing.
            Assert.Equal("Not Found", PatientLookup.GetPatientDetails("H999999", PatientLookup.PatientIdTypes.Local, Discharge).Patients(0).FullName)
            ' The keys are sorted here, so the lookup's own order does not matter. The national
            ' listing has two entries where the local listing has three.
            Assert.Equal({"9434765870", "9434765919"}, PatientLookup.GetActiveInpatientsOnWard("WA", PatientLookup.PatientIdTypes.National).Select(Function(x) x.Key).OrderBy(Function(x) x))
            Assert.Equal(3, PatientLookup.GetActiveInpatientsOnWard("WA", PatientLookup.PatientIdTypes.Local).Count)
            Assert.Equal("H100002", PatientLookup.GetPatientFromNameAndDOB("Brian", "Baker", New Date(1962, 9, 30), "").LocalID)
            ' A date of birth that is one day off finds nobody.
            Assert.Null(PatientLookup.GetPatientFromNameAndDOB("Brian", "Baker", New Date(1962, 9, 29), ""))
        End Using
    End Sub

    <Fact>
    Public Sub Hl7ModeAsksThePeerForThePatient()
        ' The PASDSNS value points at the same host and port that Ensure probes for the peer.
        ' NATIDQRY and LOCALIDQRY are set alongside it and restored with it.
        Using New SettingsScope(New Dictionary(Of String, String) From {{"PASDSNS", "HL7,127.0.0.1;2575"}, {"NATIDQRY", "NHS"}, {"LOCALIDQRY", "MRN"}})
            Dim p = PatientLookup.GetPatientDetails("9434765846", PatientLookup.PatientIdTypes.National, Discharge).Patients.Single
            Assert.Equal({"Ellis", "Edward", "H300001", "07700900005"}, {p.FamilyName, p.Forename, p.LocalID, p.Mobile})
            Assert.Equal(PatientViewModel.Genders.Male, p.Gender)
            Assert.Equal(New Date(1958, 2, 14), p.DOB.Value)
            Assert.Equal("fiona.fox@mail.example", PatientLookup.GetPatientDetails("H300002", PatientLookup.PatientIdTypes.Local, Discharge).Patients(0).EMail)
            ' In HL7 mode, the name and date-of-birth search finds nothing for this patient.
            Assert.Null(PatientLookup.GetPatientFromNameAndDOB("Fiona", "Fox", New Date(1991, 7, 30), ""))
        End Using
    End Sub

    <Fact>
    Public Sub DemoModeMakesUpAPatientAndNoneFindsNothing()
        Using New SettingsScope(New Dictionary(Of String, String) From {{"PASDSNS", "DEMO"}})
            ' In DEMO mode, the ID comes back as the local ID with its space removed and
            ' upper-cased, so "abc 123" gives "ABC123".
            Assert.Equal("ABC123", PatientLookup.GetPatientDetails("abc 123", PatientLookup.PatientIdTypes.Local, Discharge).Patients(0).LocalID)
            ' An ID of the form "abc defg" gives no result at all.
            Assert.Null(PatientLookup.GetPatientDetails("abc defg", PatientLookup.PatientIdTypes.Local, Discharge))
            Assert.Equal(3, PatientLookup.GetSupplierName("medical products").Count)
        End Using
        Using New SettingsScope(New Dictionary(Of String, String) From {{"PASDSNS", "NONE"}})
            ' With NONE, both the patient lookup and the ward listing return Nothing.
            Assert.Null(PatientLookup.GetPatientDetails("H100001", PatientLookup.PatientIdTypes.Local, Discharge))
            Assert.Null(PatientLookup.GetActiveInpatientsOnWard("WA", PatientLookup.PatientIdTypes.Local))
        End Using
    End Sub
End Class
