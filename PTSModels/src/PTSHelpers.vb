' Shared helper functions used across the application. They move a requested time into a
' dispensary's opening hours before adding a prescription type's target minutes, and derive
' numbers from keys held in app settings. They also build display text from enums and plurals,
' protect strings for the local machine, choose an automated printer, and map a user's Active
' Directory groups to a role map. The module keeps no fields, so no state is shared between calls.
' Each database-backed function opens its own ApplicationDbContext and reads settings through
' GetAppSetting. Most failures come back as 0, False or Nothing rather than being thrown.
Imports System.Text
Imports System.Globalization
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Data.Entity.Design.PluralizationServices
Imports System.Text.RegularExpressions
Imports System.DirectoryServices.AccountManagement
Imports System.Web
Imports System.ComponentModel.DataAnnotations
Imports Elmah

Public Module PTSHelpers

    ''' <summary>
    ''' Moves the requested time forward until it falls within the dispensary's hours, then adds the
    ''' target minutes. Example: Monday 18:30 with Monday and Tuesday hours of 09:00 to 18:00 and a
    ''' 60 minute target gives Tuesday 00:00, then Tuesday 09:00, and returns Tuesday 10:00.
    ''' </summary>
    Public Function CalcTargetDateTime(requestedDate As Date, presType As PrescriptionType, disp As Dispensary, Optional whichTarget As String = "TargetCompletionTime") As Date
        ' Any whichTarget other than "TargetDeliveryTime" uses the completion minutes. A missing
        ' minutes value counts as 0, so the result is just the adjusted start time.
        Dim targetMins As Long = 0

        If whichTarget = "TargetDeliveryTime" Then
            If IsNothing(presType.TargetDeliveryMins) Then
                targetMins = 0
            Else
                targetMins = presType.TargetDeliveryMins
            End If
        Else
            If IsNothing(presType.TargetCompletionMins) Then
                targetMins = 0
            Else
                targetMins = presType.TargetCompletionMins
            End If
        End If
        ' Always adds the minutes straight to the request and ignores opening hours. Never and
        ' IfDispensaryIsOpen both walk the opening hours. Any other value leaves the Select
        ' without a Return, so the function yields the default Date.
        Select Case presType.EPrescribeStartType
            Case PrescriptionType.EPrescribeStartTypes.IfDispensaryIsOpen, PrescriptionType.EPrescribeStartTypes.Never
                While True
                    ' With Monday as the first day of the week, DatePart numbers Monday 1 through
                    ' Sunday 7, which matches the cases below.
                    Select Case DatePart(DateInterval.Weekday, requestedDate, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1)
                        Case 1
                            ' Equal opening and closing times mark the day as closed. The date
                            ' advances one day but keeps its time of day, and the loop checks it
                            ' against the next day's hours.
                            If disp.MondayOpeningTime = disp.MondayClosingTime Then
                                requestedDate = DateAdd(DateInterval.Day, 1, requestedDate)
                            Else
                                ' Both bounds are inclusive, so a request at exactly closing time
                                ' counts as open. The target minutes then run from the request
                                ' itself, even past closing.
                                If requestedDate.TimeOfDay >= disp.MondayOpeningTime And requestedDate.TimeOfDay <= disp.MondayClosingTime Then
                                    Return DateAdd(DateInterval.Minute, targetMins, requestedDate)
                                ElseIf requestedDate.TimeOfDay > disp.MondayClosingTime Then
                                    ' After closing, the date moves to the start of the next day
                                    ' and the loop re-checks it against that day's hours.
                                    requestedDate = DateAdd(DateInterval.Day, 1, requestedDate).Date
                                Else
                                    ' A request before opening starts at that day's opening time.
                                    ' CDate parses the joined text using the current culture, the
                                    ' same culture ToShortDateString formatted the date in.
                                    Return DateAdd(DateInterval.Minute, targetMins, CDate(requestedDate.ToShortDateString & " " & disp.MondayOpeningTime.ToString()))
                                End If
                            End If
                        ' Tuesday through Sunday repeat the Monday logic with that day's opening
                        ' and closing times.
                        Case 2
                            If disp.TuesdayOpeningTime = disp.TuesdayClosingTime Then
                                requestedDate = DateAdd(DateInterval.Day, 1, requestedDate)
                            Else
                                If requestedDate.TimeOfDay >= disp.TuesdayOpeningTime And requestedDate.TimeOfDay <= disp.TuesdayClosingTime Then
                                    Return DateAdd(DateInterval.Minute, targetMins, requestedDate)
                                ElseIf requestedDate.TimeOfDay > disp.TuesdayClosingTime Then
                                    requestedDate = DateAdd(DateInterval.Day, 1, requestedDate).Date
                                Else
                                    Return DateAdd(DateInterval.Minute, targetMins, CDate(requestedDate.ToShortDateString & " " & disp.TuesdayOpeningTime.ToString()))
                                End If
                            End If
                        Case 3
                            If disp.WednesdayOpeningTime = disp.WednesdayClosingTime Then
                                requestedDate = DateAdd(DateInterval.Day, 1, requestedDate)
                            Else
                                If requestedDate.TimeOfDay >= disp.WednesdayOpeningTime And requestedDate.TimeOfDay <= disp.WednesdayClosingTime Then
                                    Return DateAdd(DateInterval.Minute, targetMins, requestedDate)
                                ElseIf requestedDate.TimeOfDay > disp.WednesdayClosingTime Then
                                    requestedDate = DateAdd(DateInterval.Day, 1, requestedDate).Date
                                Else
                                    Return DateAdd(DateInterval.Minute, targetMins, CDate(requestedDate.ToShortDateString & " " & disp.WednesdayOpeningTime.ToString()))
                                End If
                            End If
                        Case 4
                            If disp.ThursdayOpeningTime = disp.ThursdayClosingTime Then
                                requestedDate = DateAdd(DateInterval.Day, 1, requestedDate)
                            Else
                                If requestedDate.TimeOfDay >= disp.ThursdayOpeningTime And requestedDate.TimeOfDay <= disp.ThursdayClosingTime Then
                                    Return DateAdd(DateInterval.Minute, targetMins, requestedDate)
                                ElseIf requestedDate.TimeOfDay > disp.ThursdayClosingTime Then
                                    requestedDate = DateAdd(DateInterval.Day, 1, requestedDate).Date
                                Else
                                    Return DateAdd(DateInterval.Minute, targetMins, CDate(requestedDate.ToShortDateString & " " & disp.ThursdayOpeningTime.ToString()))
                                End If

                            End If
                        Case 5
                            If disp.FridayOpeningTime = disp.FridayClosingTime Then
                                requestedDate = DateAdd(DateInterval.Day, 1, requestedDate)
                            Else
                                If requestedDate.TimeOfDay >= disp.FridayOpeningTime And requestedDate.TimeOfDay <= disp.FridayClosingTime Then
                                    Return DateAdd(DateInterval.Minute, targetMins, requestedDate)
                                ElseIf requestedDate.TimeOfDay > disp.FridayClosingTime Then
                                    requestedDate = DateAdd(DateInterval.Day, 1, requestedDate).Date
                                Else
                                    Return DateAdd(DateInterval.Minute, targetMins, CDate(requestedDate.ToShortDateString & " " & disp.FridayOpeningTime.ToString()))
                                End If

                            End If
                        Case 6
                            If disp.SaturdayOpeningTime = disp.SaturdayClosingTime Then
                                requestedDate = DateAdd(DateInterval.Day, 1, requestedDate)
                            Else
                                If requestedDate.TimeOfDay >= disp.SaturdayOpeningTime And requestedDate.TimeOfDay <= disp.SaturdayClosingTime Then
                                    Return DateAdd(DateInterval.Minute, targetMins, requestedDate)
                                ElseIf requestedDate.TimeOfDay > disp.SaturdayClosingTime Then
                                    requestedDate = DateAdd(DateInterval.Day, 1, requestedDate).Date
                                Else
                                    Return DateAdd(DateInterval.Minute, targetMins, CDate(requestedDate.ToShortDateString & " " & disp.SaturdayOpeningTime.ToString()))
                                End If
                            End If
                        Case 7
                            If disp.SundayOpeningTime = disp.SundayClosingTime Then
                                requestedDate = DateAdd(DateInterval.Day, 1, requestedDate)
                            Else
                                If requestedDate.TimeOfDay >= disp.SundayOpeningTime And requestedDate.TimeOfDay <= disp.SundayClosingTime Then
                                    Return DateAdd(DateInterval.Minute, targetMins, requestedDate)
                                ElseIf requestedDate.TimeOfDay > disp.SundayClosingTime Then
                                    requestedDate = DateAdd(DateInterval.Day, 1, requestedDate).Date
                                Else
                                    Return DateAdd(DateInterval.Minute, targetMins, CDate(requestedDate.ToShortDateString & " " & disp.SundayOpeningTime.ToString()))
                                End If
                            End If
                    End Select
                End While

            ' Ignores opening hours entirely.
            Case PrescriptionType.EPrescribeStartTypes.Always
                Return DateAdd(DateInterval.Minute, targetMins, requestedDate)
        End Select

    End Function
    ''' <summary>
    ''' Takes the DISPLICKEY setting, places a decimal point in it, and divides the result by the
    ''' square root of SUPPORTID. The rounded quotient is returned.
    ''' </summary>
    Public Function MaxDispensaries() As Integer
        Using db As New ApplicationDbContext
            Dim dispkey As String = db.GetAppSetting("DISPLICKEY")
            ' GetAppSetting's text is converted implicitly to Double before the square root. A
            ' non-numeric setting throws, and nothing here catches it.
            Dim supportId As Double = Math.Sqrt(db.GetAppSetting("SUPPORTID"))

            ' The last character must be a digit d. When d is 0, that digit is dropped. Otherwise
            ' a point goes after the first d-1 characters and Mid keeps everything from position
            ' d, including d itself, so "12343" becomes "12.343".
            If CInt(Right(dispkey, 1)) = 0 Then
                dispkey = Left(dispkey, Len(dispkey) - 1)
            Else
                dispkey = Left(dispkey, CInt(Right(dispkey, 1)) - 1) & "." & Mid(dispkey, Right(dispkey, 1))
            End If

            ' The string is converted implicitly to Double for the division. CInt then rounds to
            ' the nearest integer, taking halves to even.
            Return CInt(dispkey / supportId)
        End Using
    End Function
    ''' <summary>
    ''' True only when the reshaped key, formatted to four decimals, matches the square root of
    ''' SUPPORTID times 512 formatted the same way.
    ''' </summary>
    Public Function HasValidCDRegisterLicence(LicenceKey As String) As Boolean
        Using db As New ApplicationDbContext
            Try
                ' Both sides are formatted with the invariant culture to four places, so the check
                ' compares text rather than floating-point values.
                Dim thiscode As String = (Math.Sqrt(db.GetAppSetting("SUPPORTID") * 512).ToString("#.0000", CultureInfo.InvariantCulture))
                ' Uses the same decimal-point placement as MaxDispensaries but has no branch for a
                ' final 0. In that case Left gets a negative length and throws, which the Catch
                ' turns into False.
                LicenceKey = Left(LicenceKey, CInt(Right(LicenceKey, 1)) - 1) & "." & Mid(LicenceKey, Right(LicenceKey, 1))
                Dim submittedcode As String = CDbl(LicenceKey).ToString("#.0000", CultureInfo.InvariantCulture)
                If thiscode = submittedcode Then Return True
                Return False
            Catch ex As Exception
                Return False
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Reads the DisplayAttribute Name on the enum member and spaces out lower-to-upper boundaries.
    ''' Every member passed in needs that attribute, or Name is read on Nothing and throws.
    ''' </summary>
    Public Function GetDisplayName1(enumValue As [Enum]) As String
        Return Regex.Replace(enumValue.GetType().GetMember(enumValue.ToString()).First().GetCustomAttribute(Of DisplayAttribute)(). _
                        Name, "([a-z])([A-Z])", "$1 $2")
    End Function
    ''' <summary>
    ''' Inserts a space only where a lowercase letter meets an uppercase one. "ControlledDrug"
    ''' becomes "Controlled Drug", while "PTSRole" is returned unchanged.
    ''' </summary>
    Public Function CamelCaseConverter(name As String) As String
        Return Regex.Replace(name, "([a-z])([A-Z])", "$1 $2")
    End Function
    ''' <summary>
    ''' Returns valueIfEmpty for an empty string. Nothing also equals "" in VB, so it behaves the
    ''' same way.
    ''' </summary>
    Public Function GetPlural(s As String, Optional valueIfEmpty As String = "", Optional number As Decimal = -1) As String
        If s = "" Then Return valueIfEmpty
        Dim ps As PluralizationService = PluralizationService.CreateService(CultureInfo.GetCultureInfo("en-GB"))
        ' number defaults to -1, so omitting it pluralises any singular word. A number of 1 keeps
        ' "Prescription", while 3 gives "Prescriptions". Words the service already sees as plural
        ' are returned unchanged.
        If (ps.IsSingular(s) And Convert.ToDouble(number) <> 1) Then Return ps.Pluralize(s)
        Return s
    End Function
    ''' <summary>
    ''' Protects the UTF-16 bytes with DPAPI at LocalMachine scope and no entropy, then
    ''' Base64-encodes them. The result can only be decrypted on the same machine, and DecryptString
    ''' must use the same scope and encoding.
    ''' </summary>
    Public Function EncryptString(input As SecureString) As String
        Return Convert.ToBase64String(ProtectedData.Protect(Encoding.Unicode.GetBytes(ToInsecureString(input)), Nothing, DataProtectionScope.LocalMachine))
    End Function
    ''' <summary>
    ''' Reverses EncryptString. Invalid Base64 or data protected elsewhere throws, and nothing here
    ''' catches it.
    ''' </summary>
    Public Function DecryptString(encryptedData As String) As SecureString
        Dim data = ProtectedData.Unprotect(Convert.FromBase64String(encryptedData), Nothing, DataProtectionScope.LocalMachine)
        Return ToSecureString(Encoding.Unicode.GetString(data))
    End Function
    ''' <summary>
    ''' Copies each character into the SecureString and makes it read-only, so callers cannot append
    ''' to the value they receive.
    ''' </summary>
    Public Function ToSecureString(input As String) As SecureString
        Dim secure = New SecureString()
        For Each c In input
            secure.AppendChar(c)
        Next
        secure.MakeReadOnly()
        Return secure
    End Function
    ''' <summary>
    ''' Copies the SecureString through an unmanaged BSTR. The Finally zeroes and frees that buffer
    ''' whether or not the copy succeeds.
    ''' </summary>
    Public Function ToInsecureString(input As SecureString) As String
        Dim returnValue = String.Empty
        Dim ptr = Marshal.SecureStringToBSTR(input)

        Try

            ' If the copy throws, the exception is swallowed and an empty string is returned.
            returnValue = Marshal.PtrToStringBSTR(ptr)
        Catch ex As Exception
            'Do nothing                    
        Finally
            Marshal.ZeroFreeBSTR(ptr)
        End Try
        Return returnValue
    End Function
    ''' <summary>
    ''' Finds the dispensary's printers whose isAutomatedDefault holds a comma-separated list of
    ''' prescription type IDs. The first printer whose list contains the requested ID wins, and 0 is
    ''' returned when none do.
    ''' </summary>
    Public Function GetAutomatedDefaultPrinterId(dispensaryId As Integer, prescriptionTypeId As Integer) As Integer
        Try
            ' Sets the function's return value, so falling out of the loop without a match returns
            ' 0.
            GetAutomatedDefaultPrinterId = 0
            Using db As New ApplicationDbContext
                Dim defPrinter As List(Of DispensaryPrinter) = (From d In db.Dispensaries
                                                                From p In d.DispensaryPrinters
                                                                Where d.DispensaryID = dispensaryId And p.isAutomatedDefault <> ""
                                                                Select p).ToList

                If defPrinter.Count = 0 Then Return 0 'No printer specified
                If IsNothing(defPrinter) = True Then Return 0 'No printer specified 
                For Each printer In defPrinter
                    'Check each printer in DB has appropriate PRESCRIPTIONTYPEID for DISPENSARYID and LOCKID and then return printerId if present.
                    Dim vals As String() = Split(printer.isAutomatedDefault, ",")

                    ' Each entry is parsed as an integer. "3,7" matches type 7, while an empty or
                    ' non-numeric entry throws and is handled by the Catch.
                    If Enumerable.Contains((From b In vals
                                            Select Integer.Parse(b)).ToArray, prescriptionTypeId) Then Return printer.PrinterID
                Next
            End Using

        Catch ex As Exception
            ' A parse or database failure reports no printer rather than raising an error.
            Return 0 'Should prevent anything funny happening..
        End Try
    End Function
    ''' <summary>
    ''' Collects the role map for each of the user's groups and returns the map whose Priority value
    ''' is smallest. Given maps with priorities 2 and 5, the priority 2 map is chosen. Ties go to
    ''' the group enumerated first, because Order By keeps the existing order.
    ''' </summary>
    Public Function GetDomainUserMap(ByVal username As String) As PTSActiveDirectoryToJobRoleMap
        'Returns the ptsactivedirectorytojobrolemap that maps to the highest security level

        Try
            Using db As New ApplicationDbContext

                ' Verbose logging is on only when the setting is exactly the text True.
                Dim verboseLogging As Boolean = IIf(db.GetAppSetting("VERBOSELOG") = "True", True, False)

                Try
                    ' Elmah's ErrorSignal is used as a log by raising HttpExceptions. Each call is
                    ' wrapped so that a missing HttpContext cannot stop the lookup.
                    If verboseLogging = True Then ErrorSignal.FromCurrentContext.Raise(New HttpException("Reading " + username + "'s security groups..."))
                Catch ex As Exception
                    'Do nothing
                End Try
                ' Establish domain context
                Dim _ADContext As PrincipalContext
                ' MACHINE searches local accounts and groups. Any other value searches the domain
                ' the process belongs to.
                If db.GetAppSetting("ADCONTEXT") = "MACHINE" Then
                    _ADContext = New PrincipalContext(ContextType.Machine) 'This PC
                Else
                    _ADContext = New PrincipalContext(ContextType.Domain)
                End If
                Using _ADContext
                ' An unknown username gives Nothing here. GetGroups then throws, and the outer
                ' Catch logs the error and returns Nothing.
                Using _UserPrincipal As UserPrincipal = UserPrincipal.FindByIdentity(_ADContext, username)

                'Get all mappings with the username
                Dim mappedroles As New List(Of PTSActiveDirectoryToJobRoleMap)

                Using _Groups As PrincipalSearchResult(Of Principal) = _UserPrincipal.GetGroups()
                For Each g In _Groups
                    Dim groupname = g.Name
                    ' The group's name is copied before the principal is disposed, so the lookup
                    ' below does not touch a disposed object.
                    g.Dispose()
                    Dim thisMap As PTSActiveDirectoryToJobRoleMap
                    Try
                        If verboseLogging = True Then ErrorSignal.FromCurrentContext.Raise(New HttpException("Looking up security group " + groupname + "..."))
                    Catch ex As Exception
                        'Do nothing
                    End Try

                    ' Mappings match on the exact group name, and only the first mapping found per
                    ' group is kept.
                    thisMap = (From m In db.PTSActiveDirectoryToJobRoleMaps Where m.ADPrincipleName = groupname).FirstOrDefault
                    If Not IsNothing(thisMap) Then
                        Try
                            If verboseLogging = True Then ErrorSignal.FromCurrentContext.Raise(New HttpException("Found mapping for " + groupname + "!"))
                        Catch ex As Exception
                            'Do nothing
                        End Try
                        mappedroles.Add(thisMap) 'will add all the user's mappings to the list
                    Else
                        Try
                            If verboseLogging = True Then ErrorSignal.FromCurrentContext.Raise(New HttpException("No mapping found for " + groupname))
                        Catch ex As Exception
                            'Do Nothing
                        End Try
                    End If
                Next
                End Using
                ' A user with no mapped group gets Nothing, the same result as an error.
                If mappedroles.Count = 0 Then 'no mappings found..FAIL!
                    Try
                        If verboseLogging = True Then ErrorSignal.FromCurrentContext.Raise(New HttpException("Could not map any of " + username + "'s security groups to PTS Roles"))
                    Catch ex As Exception
                        'Do nothing
                    End Try
                    Return Nothing
                End If
                'Show number of mappings
                Try
                    ' The chosen entry's ID is passed to GetPTSActiveDirectoryToJobRoleMap on the
                    ' still-open context. That method's result is what the caller receives.
                    If verboseLogging = True Then ErrorSignal.FromCurrentContext.Raise(New HttpException("Mapped " + mappedroles.Count.ToString + " security groups to PTS Roles for " + username))
                Catch ex As Exception
                    'Do nothing
                End Try

                'We have mappings, so find the most powerfull one!:
                Return db.GetPTSActiveDirectoryToJobRoleMap((From m In mappedroles
                                                             Order By m.Priority
                                                             Select m.PTSActiveDirectoryToJobRoleMapID).FirstOrDefault)
                End Using
                End Using
            End Using
        Catch ex As Exception
            ' Logging is attempted once more for the failure. Even if that logging throws, the
            ' function still returns Nothing.
            Try
                ErrorSignal.FromCurrentContext.Raise(New HttpException("Error in GetDomainUserMap: " + ex.Message))
            Catch iex As Exception
                'Do nothing
            End Try
            Return Nothing
        End Try
    End Function


End Module
