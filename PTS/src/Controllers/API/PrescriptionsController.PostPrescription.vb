Imports System.Data.Entity
Imports System.Net.Http
Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.Web.Http.Cors
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Rotativa
Imports PTSModels
Imports ZXing
Imports ZXing.Common

Namespace Controllers.API
    Partial Public Class PrescriptionsController
        Inherits System.Web.Http.ApiController

        ' POST: api/Prescriptions
        <EnableCors("*", "*", "*")>
        <ApiExplorerSettings(IgnoreApi:=True)>
        Function PostPrescription(prescription As PTSModels.Prescription,
                                  Optional start As Boolean? = Nothing,
                                  Optional notes As List(Of PTSModels.NoteViewModel) = Nothing,
                                  Optional ignoreDuplicateCheck As Boolean = False) As PTSModels.PTSAPIResponse
            ' Every exit path returns this one response object. Each validation failure sets
            ' Prescription to Nothing, fills a plain ResponseText and a pipe-separated
            ' ResponseScannerText, sets WasError to True and returns at once. The success path
            ' fills it after saving. The final catch fills it and falls through to the Return at
            ' the end of the method.
            Dim response As New PTSModels.PTSAPIResponse
            ' The entity that gets saved is built here field by field instead of attaching the
            ' posted object, so only the values copied below reach the database. It ends up either
            ' added as a new prescription or used only as the source of values merged into an
            ' existing one. The posted object is only read, except for three values written back
            ' onto it: a defaulted Gender, a defaulted Title and an empty uniqueDrugID on its
            ' drugs.
            Dim prescriptionDetails As New PTSModels.Prescription
            ' Both controllers are used only after SaveChanges, to post notes, record the start
            ' event and change status. They are given prescription IDs, so the target prescription
            ' must already have its database key when they run.
            Dim eventController As New EventsController
            Dim noteController As New NotesController
            ' When this is on, the allocation and merge decisions are traced by raising
            ' HttpException instances through Elmah. These are diagnostic records, not failures,
            ' and the request carries on after each one.
            Dim logThis As Boolean = False
            ' Parse prescription data into Prescription Object
            Using _context As New PTSModels.ApplicationDbContext
                ' This variable is reused as the loop variable of the drug-list search during
                ' dispensary allocation, because a VB For Each that names an existing local
                ' assigns to it. Its value has no meaning outside that loop.
                Dim dispensary As PTSModels.WardDispensary
                ' Everything up to the end of validation runs inside this Try. Nothing has been
                ' written to the database yet, so any exception ends in the catch as an Error
                ' parsing response with no side effects. One example is a FirstOrDefault that
                ' returned Nothing and is then dereferenced during dispensary selection.
                Try
                    ' Verbose tracing is on only when the VERBOSELOG setting compares equal to the
                    ' text True. IIf returns an Object, which is converted back to Boolean on
                    ' assignment.
                    logThis = IIf(_context.GetAppSetting("VERBOSELOG") = "True", True, False)

                    'this sets the new prescription requested on DateTime.Now
                    With prescriptionDetails
                        ' A request without Requested arrives with the Date default,
                        ' DateTime.MinValue, which is taken to mean now. Requested then anchors
                        ' the duplicate-check window, the default target completion time, the
                        ' default Started time and the dates of the notes posted after saving.
                        If prescription.Requested = DateTime.MinValue Then
                            .Requested = DateTime.Now
                        Else
                            .Requested = prescription.Requested
                        End If

                        ' A RepeatDate carried through here later causes the repeat system note to
                        ' be posted on whichever prescription ends up as the target.
                        If prescription.RepeatDate.HasValue Then
                            .RepeatDate = prescription.RepeatDate
                        Else
                            .RepeatDate = Nothing
                        End If

                        ' The parent ID is copied as sent, with no lookup or existence check.
                        .ParentPrescriptionID = prescription.ParentPrescriptionID

                        ' The three bag fields travel together. When no BagId is sent, Bagged and
                        ' BaggedBy are ignored even if present and stay at the entity defaults.
                        If Not IsNothing(prescription.BagId) Then
                            .BagId = prescription.BagId
                            .Bagged = prescription.Bagged
                            .BaggedBy = prescription.BaggedBy
                        End If

                        ' Status timestamps are copied as sent. Cancelled matters later: during
                        ' the merge, an existing cancelled prescription is skipped when the new
                        ' request is later than its Cancelled time.
                        .Cancelled = prescription.Cancelled
                        .Collected = prescription.Collected
                        .Completed = prescription.Completed
                        .Delivered = prescription.Delivered

                        ' Now passing OriginatingWardID and CurrentWardID on Prescription request
                        ' Current WardID, Dispensary are optional on request - these can be determined from Ward and Patient Details
                        .OriginatingWard = _context.GetWard(prescription.OriginatingWardId, False)
                        ' Ward resolution first treats OriginatingWardId as an internal ward ID.
                        ' If it finds a closed ward, the request stops here with the ward's
                        ' description in both texts. For an open ward, OriginatingWardId is
                        ' rewritten from the loaded ward.
                        If Not IsNothing(.OriginatingWard) Then
                            If .OriginatingWard.IsOpen Then
                                .OriginatingWardId = .OriginatingWard.WardID
                            Else
                                Dim wardDesc As String = .OriginatingWard.Description
                                response.Prescription = Nothing
                                response.ResponseScannerText = wardDesc & "|is closed"
                                response.ResponseText = wardDesc & " is closed"
                                response.WasError = True
                                Return response
                            End If
                        Else
                            'try using the eprescribingId
                            .OriginatingWard = _context.GetWardFromEprescribingId(CStr(prescription.OriginatingWardId))
                            ' As a fallback, the same number is looked up as an e-prescribing
                            ' identifier by converting it to text, so 42 is searched as "42". If
                            ' neither lookup matches, the response is Unknown Ward.
                            If IsNothing(.OriginatingWard) Then
                                response.Prescription = Nothing
                                response.ResponseScannerText = "Unknown|Ward"
                                response.ResponseText = "Unknown Ward"
                                response.WasError = True
                                Return response
                            Else
                                ' On this path a closed ward gives the generic Closed Ward text.
                                ' An open ward has OriginatingWardId replaced by its internal
                                ' WardID, so the saved prescription holds the internal ID
                                ' whichever identifier the caller sent.
                                If .OriginatingWard.IsOpen Then
                                    .OriginatingWardId = .OriginatingWard.WardID
                                Else
                                    response.Prescription = Nothing
                                    response.ResponseScannerText = "Closed|Ward"
                                    response.ResponseText = "Closed Ward"
                                    response.WasError = True
                                    Return response
                                End If
                            End If
                        End If

                        ' A CurrentWardId of 0 means the caller did not supply one, and the
                        ' current ward becomes the originating ward. An explicit value is resolved
                        ' by internal ID only, without the e-prescribing fallback, and the current
                        ' ward's open state is not checked.
                        If prescription.CurrentWardId = 0 Then
                            .CurrentWard = .OriginatingWard
                            .CurrentWardId = .OriginatingWardId
                        Else
                            .CurrentWard = _context.GetWard(prescription.CurrentWardId, False)
                            ' An unknown current ward is rejected with the same texts as an
                            ' unknown originating ward, so the two cases cannot be told apart from
                            ' the response.
                            If IsNothing(.CurrentWard) Then
                                response.Prescription = Nothing
                                response.ResponseScannerText = "Unknown|Ward"
                                response.ResponseText = "Unknown Ward"
                                response.WasError = True
                                Return response
                            Else
                                .CurrentWardId = .CurrentWard.WardID
                            End If
                        End If

                        ' A DispensaryId of 0 starts derivation from the current ward's dispensary
                        ' mappings. The options are tried in this order: a ward with a single
                        ' mapping; the single mapping whose dispensary supports the prescription
                        ' type; a drug-list match; a dispensary without a drug list; the ward's
                        ' automated default. An explicit DispensaryId skips all of this.
                        If prescription.DispensaryId = 0 Then
                            ' Try to determine from Ward (defaults to AutomatedDefaultPrinter if several)
                            'Dispensary is determined from the Ward and Prescription Type unless different entries for the same ward have different Dispensaries
                            'If different then Drug can also be used to determine the Dispensary.

                            ' Check count of Dispensaries for ward (any prescriptionType) - if only 1 then use it
                            If .CurrentWard.Dispensaries.Count = 1 Then
                                ' With exactly one mapping, that mapping is used whatever the
                                ' prescription type, and FirstOrDefault cannot return Nothing
                                ' because Count is 1. Type support is still enforced later, when
                                ' the dispensary is checked against the resolved prescription
                                ' type.
                                .Dispensary = .CurrentWard.Dispensaries.FirstOrDefault.Dispensary
                                .DispensaryId = .CurrentWard.Dispensaries.FirstOrDefault.DispensaryID
                                .OriginalDispensaryId = .DispensaryId
                                ' This is a trace only. The dispensary description is read back
                                ' through the ward mappings using the chosen DispensaryId.
                                If logThis Then
                                    Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Only 1 Dispensary (" &
                                                                                                            .CurrentWard.Dispensaries.Where(Function(d) d.DispensaryID = .DispensaryId).Select(Function(d) d.Dispensary.Description).FirstOrDefault &
                                                                                                            ") serves Ward " &
                                                                                                            .CurrentWard.Description &
                                                                                                            " for Prescription for Patient " &
                                                                                                            prescription.Patients(0).LocalID &
                                                                                                            " requested at " &
                                                                                                            .Requested.ToString))
                                End If
                            Else
                                ' If more than 1 dispensary we need to determine the dispensary, by checking which Dispensaries support the prescriptionTypeId
                                'and also which of the dispensaries support the Drug.
                                Dim serveCount As Integer = (From d In .CurrentWard.Dispensaries
                                                             From p In d.Dispensary.PrescriptionTypes
                                                             Where p.PrescriptionTypeID = prescription.PrescriptionTypeId
                                                             Select d
                                                             ).Count
                                ' serveCount, computed just before, counts the ward mappings whose
                                ' dispensary lists the requested PrescriptionTypeId. For example,
                                ' a ward served by A (types 1 and 2) and B (type 2) gives 2 for
                                ' type 2 and 1 for type 1. This Try wraps only the building of the
                                ' trace message, so a failure while reading patient details for
                                ' the text cannot stop the allocation.
                                Try
                                    Dim detectedException As New System.Web.HttpException("Detected " & serveCount.ToString &
                                                                                          " open Dispensaries for Ward " &
                                                                                          .CurrentWard.Description &
                                                                                          " for Prescription for Patient " &
                                                                                          prescription.Patients(0).LocalID &
                                                                                          " requested at " &
                                                                                          .Requested.ToString)
                                    If logThis Then
                                        Elmah.ErrorSignal.FromCurrentContext.Raise(detectedException)
                                    End If
                                Catch ex As Exception

                                End Try

                                ' Exactly one dispensary supports the type, so it is picked.
                                ' Dispensary and DispensaryId come from two separate evaluations
                                ' of the same filter, each taking its first match, so they
                                ' describe the same mapping.
                                If serveCount = 1 Then
                                    .Dispensary = (From d In .CurrentWard.Dispensaries
                                                   From p In d.Dispensary.PrescriptionTypes
                                                   Where p.PrescriptionTypeID = prescription.PrescriptionTypeId
                                                   Select d
                                                   ).FirstOrDefault.Dispensary
                                    .DispensaryId = (From d In .CurrentWard.Dispensaries
                                                     From p In d.Dispensary.PrescriptionTypes
                                                     Where p.PrescriptionTypeID = prescription.PrescriptionTypeId
                                                     Select d.DispensaryID
                                                     ).FirstOrDefault
                                    .OriginalDispensaryId = .DispensaryId
                                    If logThis Then
                                        Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Only 1 OPEN Dispensary (" &
                                                                                                                .CurrentWard.Dispensaries.Where(Function(d) d.DispensaryID = .DispensaryId).Select(Function(d) d.Dispensary.Description).FirstOrDefault &
                                                                                                                ") for Ward " &
                                                                                                                .CurrentWard.Description &
                                                                                                                " for Prescription for Patient " &
                                                                                                                prescription.Patients(0).LocalID &
                                                                                                                " requested at " &
                                                                                                                .Requested.ToString))
                                    End If
                                ElseIf serveCount > 1 Then

                                    ' More than one dispensary serves - determine by checking Drug
                                    If prescription.Patients.Count = 1 Then
                                        ' We can only check on the Drug if there is 1 patient with 1 drug
                                        If Not IsNothing(prescription.Patients(0).Drugs) AndAlso prescription.Patients(0).Drugs.Count = 1 Then

                                            ' This runs only when more than one dispensary
                                            ' supports the type and the request has one patient
                                            ' with one drug. The candidates are the ward's
                                            ' dispensaries that have any drug list at all, in
                                            ' mapping order, whether or not they support the type.
                                            ' The first whose list contains the requested DrugID
                                            ' wins, and Exit For stops at that match. For example,
                                            ' if A lists drug 17 and B lists none, a request for
                                            ' 17 goes to A, while one for 18 finds nothing here.
                                            For Each dispensary In .CurrentWard.Dispensaries.Where(Function(d) d.Dispensary.Drugs.Count > 0)
                                                If dispensary.Dispensary.Drugs.Where(Function(dd) dd.DrugID = prescription.Patients(0).Drugs(0).DrugID).Count > 0 Then
                                                    .Dispensary = dispensary.Dispensary
                                                    .DispensaryId = dispensary.DispensaryID
                                                    .OriginalDispensaryId = .DispensaryId
                                                    If logThis Then
                                                        Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Drug " &
                                                                                                            prescription.Patients(0).Drugs(0).DrugID &
                                                                                                            " found in " & dispensary.Dispensary.Description & " dispensary. Set DispensaryID to " & .DispensaryId.ToString & " for Ward " &
                                                                                                            .CurrentWard.Description &
                                                                                                            " for Prescription for Patient " &
                                                                                                            prescription.Patients(0).LocalID &
                                                                                                            " requested at " &
                                                                                                            .Requested.ToString))
                                                    End If
                                                    Exit For
                                                End If
                                            Next
                                            ' No drug list matched. If more than one mapped
                                            ' dispensary has an empty drug list, the first
                                            ' automated-default mapping is chosen; otherwise the
                                            ' first dispensary with an empty drug list is chosen.
                                            ' For example, if A lists drugs, B and C do not, and C
                                            ' is the automated default, there are two empty lists,
                                            ' so C is chosen. With no empty-list dispensary at
                                            ' all, FirstOrDefault returns Nothing, the .Dispensary
                                            ' access raises, and the request ends as Error
                                            ' parsing.
                                            If IsNothing(.Dispensary) Then
                                                ' Not found (probably due to unique drug)
                                                ' First check to see if more than 1 open automatedDefaultDispensary
                                                ' Select the first automated default dispensary for the ward and assign against transaction
                                                If .CurrentWard.Dispensaries.Where(Function(d) d.Dispensary.Drugs.Count = 0).Count > 1 Then
                                                    ' The automated default is taken from all of the
                                                    ' ward's mappings, not only from those without a
                                                    ' drug list.
                                                    .Dispensary = .CurrentWard.Dispensaries.Where(Function(d) d.isAutomatedDefault).FirstOrDefault.Dispensary
                                                    .DispensaryId = .CurrentWard.Dispensaries.Where(Function(d) d.isAutomatedDefault).Select(Function(d) d.DispensaryID).FirstOrDefault
                                                    .OriginalDispensaryId = .DispensaryId
                                                    If logThis Then
                                                        Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Drug " &
                                                                                                                         prescription.Patients(0).Drugs(0).DrugID &
                                                                                                                         " NOT found. Allocating to automated default dispensary (" & .Dispensary.Description & ") for Ward " &
                                                                                                                         .CurrentWard.Description &
                                                                                                                         " for Prescription for Patient " &
                                                                                                                         prescription.Patients(0).LocalID &
                                                                                                                         " requested at " &
                                                                                                                         .Requested.ToString))
                                                    End If
                                                Else
                                                    ' Select first dispensary without a drug list
                                                    .Dispensary = .CurrentWard.Dispensaries.Where(Function(d) d.Dispensary.Drugs.Count = 0).FirstOrDefault.Dispensary
                                                    ' In this branch at most one dispensary has an empty
                                                    ' drug list, and when there is one, it is the one
                                                    ' chosen.
                                                    .DispensaryId = .CurrentWard.Dispensaries.Where(Function(d) d.Dispensary.Drugs.Count = 0).Select(Function(d) d.DispensaryID).FirstOrDefault
                                                    .OriginalDispensaryId = .DispensaryId
                                                    If logThis Then
                                                        Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Drug " &
                                                                                                                         prescription.Patients(0).Drugs(0).DrugID &
                                                                                                                         " NOT found. Allocating to " & .Dispensary.Description & " dispensary for Ward " &
                                                                                                                        .CurrentWard.Description &
                                                                                                                        " for Prescription for Patient " &
                                                                                                                        prescription.Patients(0).LocalID &
                                                                                                                        " requested at " &
                                                                                                                        .Requested.ToString))
                                                    End If

                                                End If
                                            End If
                                        Else
                                            ' The patient has zero or several drugs, so no choice
                                            ' is made here. Dispensary stays Nothing and the
                                            ' automated-default step below decides.
                                            If logThis Then
                                                Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("<> 1 Drug found - unable to determine dispensary for Ward " &
                                                                                                                .CurrentWard.Description &
                                                                                                                " for Prescription for Patient " &
                                                                                                                prescription.Patients(0).LocalID &
                                                                                                                " requested at " &
                                                                                                                .Requested.ToString))
                                            End If
                                        End If
                                    Else
                                        ' There are several patients or none, so the choice is
                                        ' likewise left to the automated-default step below.
                                        If logThis Then
                                            Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("<> 1 patient - unable to determine dispensary for Ward " &
                                                                                                            .CurrentWard.Description &
                                                                                                            " for Prescription for Patient " &
                                                                                                            prescription.Patients(0).LocalID &
                                                                                                            " requested at " &
                                                                                                            .Requested.ToString))
                                        End If

                                    End If
                                End If

                                ' This is the last resort within derivation: the ward's first
                                ' automated-default mapping. It is reached when no mapping
                                ' supports the type, or when the drug route chose nothing. If the
                                ' ward has no automated default, FirstOrDefault returns Nothing,
                                ' the property access raises, and the catch reports Error parsing.
                                If IsNothing(.Dispensary) Then
                                    ' select first automateddefault dispensary as Dispensary
                                    .Dispensary = .CurrentWard.Dispensaries.Where(Function(d) d.isAutomatedDefault).FirstOrDefault.Dispensary
                                    .DispensaryId = .CurrentWard.Dispensaries.Where(Function(d) d.isAutomatedDefault).Select(Function(d) d.DispensaryID).FirstOrDefault
                                    .OriginalDispensaryId = .DispensaryId
                                    If logThis Then
                                        Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Dispensary not determined from Patient/Drug/User info. Allocating to first Dispensary in list (" & .Dispensary.Description & ") for Ward " &
                                            .CurrentWard.Description &
                                            " for Prescription for Patient " &
                                            prescription.Patients(0).LocalID &
                                            " requested at " &
                                            .Requested.ToString))
                                    End If

                                End If
                            End If
                            ' This guard covers every derivation route before anything else
                            ' depends on the dispensary.
                            If IsNothing(.Dispensary) Then
                                response.Prescription = Nothing
                                response.ResponseScannerText = "Unknown|Dispensary"
                                response.ResponseText = "Unknown Dispensary"
                                response.WasError = True
                                Return response
                            End If
                        Else

                            ' An explicit DispensaryId is tried first as an internal ID. The
                            ' dispensary's open state is not checked at this point; it only
                            ' affects the start decision when the type starts only if the
                            ' dispensary is open.
                            .Dispensary = _context.Dispensaries.Where(Function(d) d.DispensaryID = prescription.DispensaryId).FirstOrDefault
                            ' can't be found probably because the desktop passes the eprescribing id
                            If IsNothing(.Dispensary) Then
                                ' The second attempt treats the number as the dispensary's
                                ' e-prescribing ID in text form. If neither attempt matches, the
                                ' response is Unknown Dispensary.
                                .Dispensary = _context.Dispensaries.Where(Function(d) d.EPrescribingID = prescription.DispensaryId.ToString).FirstOrDefault
                                If IsNothing(.Dispensary) Then
                                    response.Prescription = Nothing
                                    response.ResponseScannerText = "Unknown|Dispensary"
                                    response.ResponseText = "Unknown Dispensary"
                                    response.WasError = True
                                    Return response
                                Else
                                    ' The IDs are normalised to the internal key, and
                                    ' OriginalDispensaryId records the dispensary booked into, as
                                    ' the derived routes also do.
                                    .DispensaryId = .Dispensary.DispensaryID
                                    .OriginalDispensaryId = .DispensaryId
                                End If
                            Else
                                .DispensaryId = .Dispensary.DispensaryID
                                .OriginalDispensaryId = .DispensaryId
                            End If

                        End If

                        ' In VB a Nothing string compares equal to the empty string, so the first
                        ' test alone already covers both cases. When no requester is sent, the
                        ' dispensary's default e-prescribing user is used instead.
                        If prescription.RequestedBy = "" OrElse IsNothing(prescription.RequestedBy) Then ' added to check via dispensary default user
                            If Not IsNothing(prescriptionDetails.Dispensary) Then
                                ' Reading .Id expects the dispensary's default e-prescribing user
                                ' to be present. If that navigation is Nothing, the access raises
                                ' and the request ends as Error parsing. An empty Id is rejected
                                ' explicitly with the user-requesting texts.
                                Dim useruserName As String = prescriptionDetails.Dispensary.DefaultEPrescribingUser.Id
                                If useruserName = "" Then
                                    response.Prescription = Nothing
                                    response.ResponseScannerText = "Cannot determine|User requesting|Prescription"
                                    response.ResponseText = "Cannot determine User requesting Prescription"
                                    response.WasError = True
                                    Return response
                                Else
                                    .RequestedBy = useruserName
                                End If
                            Else
                                response.Prescription = Nothing
                                response.ResponseScannerText = "Cannot determine|User requesting|Prescription"
                                response.ResponseText = "Cannot determine User requesting Prescription"
                                response.WasError = True
                                Return response
                            End If
                        Else
                            .RequestedBy = prescription.RequestedBy
                        End If
                        ' Requester resolution tries three lookups in order: GetUserDetails, the
                        ' e-prescribing ID lookup and the barcode lookup; the first hit wins. Only
                        ' the second and third lookups rewrite RequestedBy to the user's Id; a hit
                        ' on the first keeps RequestedBy exactly as sent. For example, a scanned
                        ' barcode fails the first two lookups, is found by the third, and
                        ' RequestedBy becomes that user's Id.
                        .RequestedByUser = _context.GetUserDetails(.RequestedBy, False)

                        If IsNothing(.RequestedByUser) Then ' may only be passing the eprescribing id
                            .RequestedByUser = _context.GetUserDetailsFromEPrescribingId(.RequestedBy)
                            If IsNothing(.RequestedByUser) Then
                                .RequestedByUser = _context.GetUserDetailsFromBarcode(.RequestedBy, False)
                                If IsNothing(.RequestedByUser) Then
                                    response.Prescription = Nothing
                                    response.ResponseScannerText = "Cannot determine|User requesting|Prescription"
                                    response.ResponseText = "Cannot determine User requesting Prescription"
                                    response.WasError = True
                                    Return response
                                Else
                                    .RequestedBy = .RequestedByUser.Id
                                End If
                            Else
                                .RequestedBy = .RequestedByUser.Id
                            End If
                        End If

                        ' The type is resolved from the requested ID, or else from the
                        ' dispensary's default e-prescribing type, where an unset default becomes
                        ' 0 through GetValueOrDefault. Both PrescriptionTypeId and
                        ' OriginalPrescriptionTypeId start with the same value. The duplicate
                        ' queries below match on either one, so a prescription whose type was
                        ' later changed is still found by its original type.
                        .PrescriptionType = _context.PrescriptionTypes.Where(Function(t) t.PrescriptionTypeID = prescription.PrescriptionTypeId).FirstOrDefault
                        If IsNothing(.PrescriptionType) Then
                            .PrescriptionType = _context.GetPrescriptionType(.Dispensary.DefaultEPrescribingPrescriptionTypeID.GetValueOrDefault)
                            If IsNothing(.PrescriptionType) Then
                                response.Prescription = Nothing
                                response.ResponseScannerText = "Invalid|Prescription Type"
                                response.ResponseText = "Invalid Pescription Type"
                                response.WasError = True
                                Return response
                            Else
                                .PrescriptionTypeId = .PrescriptionType.PrescriptionTypeID
                                .OriginalPrescriptionTypeId = .PrescriptionType.PrescriptionTypeID
                            End If
                        Else
                            .PrescriptionTypeId = .PrescriptionType.PrescriptionTypeID
                            .OriginalPrescriptionTypeId = .PrescriptionType.PrescriptionTypeID
                        End If
                        ' The chosen dispensary must list the chosen type. This also applies to
                        ' dispensaries picked without looking at the type, such as a single ward
                        ' mapping or the automated default, so a derived dispensary can still be
                        ' refused here.
                        If .Dispensary.PrescriptionTypes.Where(Function(p) p.PrescriptionTypeID = .PrescriptionType.PrescriptionTypeID).Count = 0 Then
                            response.Prescription = Nothing
                            response.ResponseScannerText = "Invalid|Prescription Type"
                            response.ResponseText = "Invalid Pescription Type for Dispensary being booked-in to."
                            response.WasError = True
                            Return response
                        End If

                        ' A start flag sent by the caller is kept at this point; only a missing
                        ' one is derived from the type's EPrescribeStartType. For
                        ' IfDispensaryIsOpen, the dispensary's open state is read at request time.
                        ' A value outside the three cases leaves start as Nothing, which VB's If
                        ' statement treats as False further on.
                        If IsNothing(start) Then
                            'set start state from the prescription type
                            Select Case .PrescriptionType.EPrescribeStartType
                                Case PTSModels.PrescriptionType.EPrescribeStartTypes.Always
                                    start = True
                                Case PTSModels.PrescriptionType.EPrescribeStartTypes.IfDispensaryIsOpen
                                    start = .Dispensary.IsOpen
                                Case PTSModels.PrescriptionType.EPrescribeStartTypes.Never
                                    start = False
                            End Select
                        End If
                        ' Printer cascade: first the requested PrinterId. Then the automated
                        ' default printer for this dispensary, type, requesting user and label
                        ' style. Then the dispensary's printer with the lowest PrinterID. Finally,
                        ' PrinterId is set to 1 with no Printer loaded. Whenever a printer is
                        ' found, PrinterId is copied from it.
                        .Printer = _context.GetPrinter(prescription.PrinterId)
                        If IsNothing(.Printer) Then
                            .Printer = _context.GetPrinter(PTSShared.GetAutomatedDefaultPrinterId(prescriptionDetails.Dispensary.DispensaryID,
                                                                                                  prescriptionDetails.PrescriptionTypeId,
                                                                                                  .RequestedByUser.Id,
                                                                                                  prescriptionDetails.PrescriptionType.LabelStyle))
                            If IsNothing(.Printer) Then
                                ' Ordering by PrinterID makes this fallback deterministic: the
                                ' lowest-numbered printer mapped to the dispensary is chosen.
                                .Printer = prescriptionDetails.Dispensary.DispensaryPrinters.Select(Function(p) p.Printer).OrderBy(Function(a) a.PrinterID).FirstOrDefault
                                If IsNothing(.Printer) Then
                                    .PrinterId = 1
                                Else
                                    .PrinterId = .Printer.PrinterID
                                End If
                            Else
                                .PrinterId = .Printer.PrinterID
                            End If
                        Else
                            .PrinterId = .Printer.PrinterID
                        End If

                        ' MinValue again means not supplied, so the target becomes Requested plus
                        ' the type's TargetCompletionMins. Started has not been assigned on the
                        ' new entity yet, so the inner IIf always picks Requested. For example,
                        ' Requested at 10:00 with 90 minutes gives 11:30, whether or not start is
                        ' set.
                        If prescription.TargetCompletionTime = DateTime.MinValue Then 'Not passed - get from prescriptionType
                            If Not IsNothing(prescriptionDetails.PrescriptionType) Then
                                .TargetCompletionTime = DateAdd(DateInterval.Minute,
                                                                prescriptionDetails.PrescriptionType.TargetCompletionMins,
                                                                IIf(start = True, IIf(prescriptionDetails.Started.GetValueOrDefault = DateTime.MinValue, prescriptionDetails.Requested, prescriptionDetails.Started.GetValueOrDefault), prescriptionDetails.Requested))
                            End If
                        Else
                            .TargetCompletionTime = prescription.TargetCompletionTime
                        End If

                        ' It's a request to start when created
                        If start Then

                            ' From here on, the prescription is created already started. Its
                            ' status is Incomplete, Started and StartedBy are filled, and after
                            ' saving a start event is recorded against the target.
                            If logThis Then Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("start = True so Attempting to determine Start User for Prescription requested at " & .Requested.ToString))
                            ' Started defaults to Requested, so a started prescription's timeline
                            ' begins at the request time unless the caller sends its own start
                            ' time.
                            If IsNothing(prescription.Started) OrElse Not prescription.Started.HasValue Then
                                .Started = .Requested
                            Else
                                .Started = prescription.Started
                            End If
                            .Status = PTSModels.Prescription.PrescriptionStatus.Incomplete
                            ' FixedCompletionTime is True when the target differs from Requested
                            ' plus the type's minutes, which happens only when the caller sent a
                            ' different target, and never for regimen types. For example, with a
                            ' 60-minute type and Requested at 09:00, a sent target of 11:00 is
                            ' fixed, while the computed 10:00 is not. And evaluates both sides.
                            If prescriptionDetails.TargetCompletionTime <> DateAdd(DateInterval.Minute, .PrescriptionType.TargetCompletionMins, .Requested) And Not prescriptionDetails.PrescriptionType.isRegimen Then
                                .FixedCompletionTime = True
                            Else
                                .FixedCompletionTime = False
                            End If
                            ' With no StartedBy, the requester is also the starter. Otherwise the
                            ' same three-step lookup as for RequestedBy runs, and a StartedBy that
                            ' matches no user rejects the whole request.
                            If IsNothing(prescription.StartedBy) OrElse prescription.StartedBy = "" Then 'if not passed just set by RequestedBy
                                If logThis Then Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("StartedBy not passed, attempting to set from RequestedBy...."))
                                .StartedBy = .RequestedBy
                                .StartedByUser = .RequestedByUser
                            Else

                                .StartedBy = prescription.StartedBy
                                .StartedByUser = _context.GetUserDetails(.StartedBy, False)
                                If IsNothing(.StartedByUser) Then ' may only be passing the eprescribing id
                                    .StartedByUser = _context.GetUserDetailsFromEPrescribingId(.StartedBy)
                                    If IsNothing(.StartedByUser) Then
                                        .StartedByUser = _context.GetUserDetailsFromBarcode(.StartedBy, False)
                                        If IsNothing(.StartedByUser) Then
                                            response.Prescription = Nothing
                                            response.ResponseScannerText = "Cannot determine|User starting|Prescription"
                                            response.ResponseText = "Cannot determine User starting Prescription"
                                            response.WasError = True
                                            Return response
                                        Else
                                            .StartedBy = .StartedByUser.Id
                                        End If
                                    Else
                                        .StartedBy = .StartedByUser.Id
                                    End If
                                End If
                            End If

                        Else
                            ' When not starting, the status is Pending and Started and StartedBy
                            ' stay unset. Later steps that need Started fall back to Requested,
                            ' except the suspension step, which reads Started.Value directly.
                            .Status = PTSModels.Prescription.PrescriptionStatus.Pending
                        End If
                        ' TargetDeliveryTime is copied as sent, with no default.
                        .TargetDeliveryTime = prescription.TargetDeliveryTime

                        ' A ticket number is allocated from the dispensary and type only when the
                        ' caller sent none. The allocation happens before the duplicate check, so
                        ' it also takes place when the request is later merged into an existing
                        ' prescription and this entity is never saved.
                        If Not IsNothing(prescription.TicketNumber) Then
                            .TicketNumber = prescription.TicketNumber
                        Else
                            .TicketNumber = _context.GetNextTicketNumber(.Dispensary, .PrescriptionType)
                        End If

                        ' can't add straight from the request as patient add has to set properties which javascript doesn't pass
                        .Patients = New List(Of PTSModels.Patient)
                        ' Patients are rebuilt, not reused. Each optional field is kept only when
                        ' the prescription type shows it and is Nothing otherwise. FamilyName,
                        ' Forename, LocalID, NationalID, the item counts and Title are always
                        ' copied. A request with no Patients list leaves the new prescription with
                        ' none, which the booking-in check below may reject.
                        If Not IsNothing(prescription.Patients) Then
                            For Each _patient In prescription.Patients
                                ' default unknown gender if empty
                                If _patient.Gender = Nothing Then
                                    ' The default is written onto the request's own patient before
                                    ' copying, so a shown Gender is never left empty.
                                    _patient.Gender = PTSModels.Patient.Genders.Unknown
                                End If
                                ' default unknown title if empty
                                If _patient.Title = Nothing Then
                                    ' Title is always copied, so this default guarantees every new
                                    ' patient carries a Title.
                                    _patient.Title = PTSModels.Patient.Titles.Unknown
                                End If
                                ' Just check options here - service will complain about consistency
                                Dim _eprPatient As New PTSModels.Patient With {
                                    .DOB = IIf(prescriptionDetails.PrescriptionType.ShowDOB, _patient.DOB, Nothing),
                                    .EMail = IIf(prescriptionDetails.PrescriptionType.ShowEMail, _patient.EMail, Nothing),
                                    .Address = IIf(prescriptionDetails.PrescriptionType.ShowAddress, _patient.Address, Nothing),
                                    .FamilyName = _patient.FamilyName,
                                    .Forename = _patient.Forename,
                                    .Gender = IIf(prescriptionDetails.PrescriptionType.ShowGender, _patient.Gender, Nothing),
                                    .LocalID = _patient.LocalID,
                                    .NationalID = _patient.NationalID,
                                    .Mobile = IIf(prescriptionDetails.PrescriptionType.ShowMobile, _patient.Mobile, Nothing),
                                    .NoOfItems = _patient.NoOfItems,
                                    .NoOfItemsDispensed = _patient.NoOfItemsDispensed,
                                    .Title = _patient.Title,
                                    .VisitNumber = IIf(prescriptionDetails.PrescriptionType.ShowVisitNumber, _patient.VisitNumber, Nothing),
                                    .CostCentreID = IIf(prescriptionDetails.PrescriptionType.ShowCostCentres, _patient.CostCentreID, Nothing)
                                    }
                                ' Ensure empty strings set to nothing
                                If _eprPatient.Mobile = "" Then
                                    ' Blank strings become Nothing, so each stored patient field
                                    ' holds either a value or Nothing. This matters for the
                                    ' duplicate check: a blank NationalID becomes Nothing, fails
                                    ' that check's not-Nothing test, and the search falls through
                                    ' to LocalID. In VB a Nothing string also equals the empty
                                    ' string, so these assignments change nothing for fields that
                                    ' are already Nothing.
                                    _eprPatient.Mobile = Nothing
                                End If
                                If _eprPatient.Address = "" Then
                                    _eprPatient.Address = Nothing
                                End If
                                If _eprPatient.EMail = "" Then
                                    _eprPatient.EMail = Nothing
                                End If
                                If _eprPatient.LocalID = "" Then
                                    _eprPatient.LocalID = Nothing
                                End If
                                If _eprPatient.NationalID = "" Then
                                    _eprPatient.NationalID = Nothing
                                End If
                                If _eprPatient.VisitNumber = "" Then
                                    _eprPatient.VisitNumber = Nothing
                                End If
                                If _eprPatient.CostCentreID = "" Then
                                    _eprPatient.CostCentreID = Nothing
                                End If
                                ' Drugs are copied only when the request lists them. Each DrugID
                                ' is looked up, and both an unknown drug and a discontinued drug
                                ' are dropped without any error. PatientID is taken from the
                                ' unsaved patient, and the real key comes from the save.
                                If Not IsNothing(_patient.Drugs) Then
                                    _eprPatient.Drugs = New List(Of PTSModels.PatientDrug)
                                    For Each drug In _patient.Drugs

                                        ' First fetch drug record and check it's not discontinued
                                        Dim _drug As PTSModels.Drug = _context.GetDrug(drug.DrugID)
                                        If Not IsNothing(_drug) Then
                                            ' uniqueDrugID is normalised on the request's own drug
                                            ' before the copy, so the copied PatientDrug carries
                                            ' an empty string rather than Nothing. The merge steps
                                            ' later test it for Nothing and for empty.
                                            If IsNothing(drug.uniqueDrugID) Then
                                                drug.uniqueDrugID = ""
                                            End If
                                            If Not _drug.Discontinued Then
                                                _eprPatient.Drugs.Add(New PTSModels.PatientDrug With {.NoOfDoses = drug.NoOfDoses,
                                                                                                       .NoOfDosesDispensed = drug.NoOfDosesDispensed,
                                                                                                       .DrugID = drug.DrugID,
                                                                                                       .PatientID = _eprPatient.PatientID,
                                                                                                       .DoseFrequency = drug.DoseFrequency,
                                                                                                       .uniqueDrugID = drug.uniqueDrugID})
                                            End If

                                        End If

                                    Next
                                End If
                                ' Don't add a patient whose drugs are all discontinued when the prescription type shows drugs
                                If Not (CType(prescriptionDetails.PrescriptionType.ShowDrugs, Boolean) And _eprPatient.Drugs.Count = 0) Then
                                    ' CType turns any non-zero ShowDrugs value into True. A
                                    ' patient is dropped when the type uses drugs and none of the
                                    ' patient's drugs survived. And evaluates both sides, so
                                    ' Drugs.Count is read even when ShowDrugs is zero. For
                                    ' example, with two requested drugs that are both
                                    ' discontinued, on a type that shows drugs, the patient is not
                                    ' added.
                                    prescriptionDetails.Patients.Add(_eprPatient)
                                End If

                            Next
                        End If
                        ' This rejection applies only to types that need patients for booking in.
                        ' A type with NoOfPatientsForBookingIn of 0 can be saved with no patients
                        ' at all.
                        If prescriptionDetails.PrescriptionType.NoOfPatientsForBookingIn > 0 And prescriptionDetails.Patients.Count = 0 Then 'patients not added e.g. all drugs discontinued/not found
                            response.Prescription = Nothing
                            response.ResponseScannerText = "No|Patient|Details"
                            response.ResponseText = "No patient details were provided, or all drugs being added are discontinued."
                            response.WasError = True
                            Return response
                        End If
                    End With

                Catch ex As Exception
                    ' Signalling is wrapped on its own, so a failure inside Elmah cannot replace
                    ' the parsing error being reported.
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch eex As Exception
                    End Try
                    ' ex.Message is put into both texts. Nothing has been saved yet, so returning
                    ' here leaves the database unchanged.
                    response.ResponseText = "Error parsing " & My.Resources.DisplayResources.Prescription & ": " & ex.Message
                    response.ResponseScannerText = "Error|parsing|" & My.Resources.DisplayResources.Prescription & "|" & ex.Message
                    response.WasError = True
                    Return response
                End Try
                ' Second phase: find an existing prescription for the same patient and type, merge
                ' into it or add the new one, save, then post notes and events. After the merge
                ' step, existingPrescrs is either empty, when prescriptionDetails was added as
                ' new, or holds exactly the one existing prescription that was changed. The later
                ' steps use Count = 0 to pick their target.
                Try
                    Dim existingPrescrs As New List(Of PTSModels.Prescription)
                    ' This holds whichever patient identifier the search used, NationalID or
                    ' LocalID.
                    Dim nhsNumber As String = ""
                    ' This is set whenever the search found candidates, and it then gates moving
                    ' the merge target's current ward and dispensary.
                    Dim mergeMode As Boolean = False
                    Dim visitNumber As String = ""
                    ' Worked out here: MySQL's provider has no AddMinutes to run in the query.
                    Dim duplicatesFrom As Date = DateAdd(DateInterval.Minute, -prescriptionDetails.Dispensary.DuplicateCheckDuration, prescriptionDetails.Requested)

                    ' When the caller sets ignoreDuplicateCheck, a new prescription is added every
                    ' time: no search runs and existingPrescrs stays empty.
                    If ignoreDuplicateCheck Then
                        _context.Prescriptions.Add(prescriptionDetails)
                        If logThis Then
                            If Not IsNothing(prescriptionDetails.Patients) AndAlso prescriptionDetails.Patients.Count > 0 Then
                                Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Ignoring duplicate check for Ward " &
                                              prescriptionDetails.CurrentWard.Description &
                                              " for Prescription for Patient " &
                                              prescriptionDetails.Patients(0).LocalID &
                                              " requested at " &
                                              prescriptionDetails.Requested.ToString))
                            Else

                                Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Ignoring duplicate check for Ward " &
                                          prescriptionDetails.CurrentWard.Description &
                                          " for Prescription with no patient details requested at " &
                                          prescriptionDetails.Requested.ToString))

                            End If
                        End If
                    Else

                        'start with checking if prescription for the patient is already in application
                        If prescriptionDetails.Patients.Count = 1 Then

                            ' The search key is chosen only when there is exactly one patient.
                            ' NationalID is used when the type shows it and one was supplied;
                            ' otherwise LocalID is used when the type shows that. A type showing
                            ' neither, or a request with several patients, skips the search and
                            ' creates a new prescription.
                            If prescriptionDetails.PrescriptionType.ShowNationalID AndAlso Not IsNothing(prescriptionDetails.Patients(0).NationalID) Then
                                nhsNumber = prescriptionDetails.Patients(0).NationalID
                                ' A missing visit number becomes empty text so it can be used
                                ' inside the query.
                                visitNumber = If(IsNothing(prescriptionDetails.Patients(0).VisitNumber), "", prescriptionDetails.Patients(0).VisitNumber)

                                ' With a usable visit number, a match needs the same visit number,
                                ' patient identifier and type, with no time limit. Without one, a
                                ' match needs the same identifier and type and a Requested on or
                                ' after duplicatesFrom. For example, DuplicateCheckDuration 30 and
                                ' Requested 14:00 match anything requested from 13:30 on.
                                If prescriptionDetails.PrescriptionType.ShowVisitNumber AndAlso Not IsNothing(prescriptionDetails.Patients(0).VisitNumber) AndAlso prescriptionDetails.Patients(0).VisitNumber <> "" Then
                                    If logThis Then Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Looking for Prescriptions with nationalID " & nhsNumber & " with visit number " & prescriptionDetails.Patients(0).VisitNumber & " for Prescription for Patient " &
                                                                                                                         prescriptionDetails.Patients(0).NationalID &
                                                                                                                         " requested at " &
                                                                                                                         prescriptionDetails.Requested.ToString))
                                    ' Candidates of any status are collected, cancelled and
                                    ' completed ones included, and later steps deal with cutoff
                                    ' and cancellation. The type can match on either the current
                                    ' or the original type ID. The query yields one entry per
                                    ' matching patient row.
                                    existingPrescrs.AddRange(From pres In _context.Prescriptions
                                                             From pat In pres.Patients
                                                             Where pat.VisitNumber = visitNumber And pat.NationalID = nhsNumber And (pres.PrescriptionTypeId = prescriptionDetails.PrescriptionTypeId Or pres.OriginalPrescriptionTypeId = prescriptionDetails.PrescriptionTypeId)
                                                             Select pres)

                                    ' Only one search branch runs per request, so mergeMode ends
                                    ' up equal to whether that search found anything.
                                    If existingPrescrs.Count > 0 Then
                                        mergeMode = True
                                    End If
                                    If logThis Then Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Found " & existingPrescrs.Count.ToString &
                                                                                                                     " for Prescription for Patient with NationalID " &
                                                                                                                     prescriptionDetails.Patients(0).NationalID &
                                                                                                                     " requested at " &
                                                                                                                     prescriptionDetails.Requested.ToString))

                                Else
                                    'Visit Number not applicable so need to just match on NationalID and Type within the duplicate check duration

                                    If logThis Then
                                        ' This is the same window as duplicatesFrom, recomputed
                                        ' only for the trace text.
                                        Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Looking for Prescriptions with nationalID " & nhsNumber & " requested on or after " & DateAdd(DateInterval.Minute, (-(prescriptionDetails.Dispensary.DuplicateCheckDuration)), prescriptionDetails.Requested).ToString & " for Prescription for Patient " &
                                                                                                                         prescriptionDetails.Patients(0).NationalID &
                                                                                                                         " requested at " &
                                                                                                                         prescriptionDetails.Requested.ToString))
                                    End If
                                    ' In this time-windowed variant no visit number is involved,
                                    ' so the patient's earlier prescriptions of this type outside
                                    ' the window are not considered.
                                    existingPrescrs.AddRange(From pres In _context.Prescriptions
                                                             From pat In pres.Patients
                                                             Where pres.Requested >= duplicatesFrom And pat.NationalID = nhsNumber And (pres.PrescriptionTypeId = prescriptionDetails.PrescriptionTypeId Or pres.OriginalPrescriptionTypeId = prescriptionDetails.PrescriptionTypeId)
                                                             Select pres)

                                    If existingPrescrs.Count > 0 Then
                                        mergeMode = True
                                    End If
                                    If logThis Then
                                        Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Found " & existingPrescrs.Count.ToString &
                                                                                                                     " for Prescription for Patient with NationalID " &
                                                                                                                     prescriptionDetails.Patients(0).NationalID &
                                                                                                                     " requested at " &
                                                                                                                     prescriptionDetails.Requested.ToString))
                                    End If
                                End If

                            ElseIf prescriptionDetails.PrescriptionType.ShowLocalID Then
                                ' The local-ID search mirrors the national one and keeps the
                                ' identifier in the same variable.
                                nhsNumber = prescriptionDetails.Patients(0).LocalID
                                visitNumber = If(IsNothing(prescriptionDetails.Patients(0).VisitNumber), "", prescriptionDetails.Patients(0).VisitNumber)

                                If prescriptionDetails.PrescriptionType.ShowVisitNumber AndAlso Not IsNothing(prescriptionDetails.Patients(0).VisitNumber) AndAlso prescriptionDetails.Patients(0).VisitNumber <> "" Then
                                    ' Get existing tickets with the same local number and Visit Number
                                    ' and which are for the same prescriptionTypeID
                                    If logThis Then Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Looking for Prescriptions with localID " & nhsNumber & " with visit number " & prescriptionDetails.Patients(0).VisitNumber & " for Prescription for Patient " &
                                                                                                                     prescriptionDetails.Patients(0).LocalID &
                                                                                                                     " requested at " &
                                                                                                                     prescriptionDetails.Requested.ToString))
                                    existingPrescrs.AddRange(From pres In _context.Prescriptions
                                                             From pat In pres.Patients
                                                             Where pat.VisitNumber = visitNumber And pat.LocalID = nhsNumber And (pres.PrescriptionTypeId = prescriptionDetails.PrescriptionTypeId Or pres.OriginalPrescriptionTypeId = prescriptionDetails.PrescriptionTypeId)
                                                             Select pres)


                                    If existingPrescrs.Count > 0 Then
                                        mergeMode = True
                                    End If
                                    If logThis Then
                                        Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Found " & existingPrescrs.Count.ToString &
                                                                                                                     " for Prescription for Patient with LocalID " &
                                                                                                                     prescriptionDetails.Patients(0).LocalID &
                                                                                                                     " requested at " &
                                                                                                                     prescriptionDetails.Requested.ToString))
                                    End If
                                Else
                                    ' Visit Number not applicable so need to just match on localID and Type within the duplicate check duration
                                    If logThis Then
                                        Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Looking for Prescriptions with localID " & nhsNumber & " requested on or after " & DateAdd(DateInterval.Minute, (-(prescriptionDetails.Dispensary.DuplicateCheckDuration)), prescriptionDetails.Requested).ToString &
                                                                                                                 " for Prescription for Patient " &
                                                                                                                 prescriptionDetails.Patients(0).LocalID &
                                                                                                                 " requested at " &
                                                                                                                 prescriptionDetails.Requested.ToString))
                                    End If
                                    existingPrescrs.AddRange(From pres In _context.Prescriptions
                                                             From pat In pres.Patients
                                                             Where pres.Requested >= duplicatesFrom And pat.LocalID = nhsNumber And (pres.PrescriptionTypeId = prescriptionDetails.PrescriptionTypeId Or pres.OriginalPrescriptionTypeId = prescriptionDetails.PrescriptionTypeId)
                                                             Select pres)

                                    If existingPrescrs.Count > 0 Then
                                        mergeMode = True
                                    End If
                                    If logThis Then
                                        Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Found " & existingPrescrs.Count.ToString &
                                                                                                                     " for Prescription for Patient with LocalID " &
                                                                                                                     prescriptionDetails.Patients(0).LocalID &
                                                                                                                     " requested at " &
                                                                                                                     prescriptionDetails.Requested.ToString))
                                    End If
                                End If
                            End If
                        End If

                        ' If an existing prescription is found we merge into it rather than adding a duplicate.
                        If existingPrescrs.Count > 0 Then
                            ' Merge for types without drugs. The target is the first candidate
                            ' that is not past its e-prescribe cutoff and whose current type, not
                            ' only its original type, equals the new type. Merging copies the new
                            ' item counts onto the target's first patient, replacing the old
                            ' counts rather than adding to them.
                            If prescriptionDetails.PrescriptionType.ShowDrugs = PTSModels.PrescriptionType.DrugEntry.NoDrug Then
                                Dim existingPrescr As PTSModels.Prescription = existingPrescrs.Where(Function(p) Not p.ReachedEPrescribeCutoff AndAlso p.PrescriptionTypeId = prescriptionDetails.PrescriptionTypeId).FirstOrDefault
                                If Not IsNothing(existingPrescr) Then
                                    existingPrescrs.Clear()
                                    If Not IsNothing(prescriptionDetails.Patients) AndAlso prescriptionDetails.Patients.Count > 0 Then
                                        existingPrescr.Patients(0).NoOfItems = prescriptionDetails.Patients(0).NoOfItems
                                        existingPrescr.Patients(0).NoOfItemsDispensed = prescriptionDetails.Patients(0).NoOfItemsDispensed
                                    End If
                                    ' need to set currentWardID to originating for the first existing prescription
                                    If mergeMode And Not existingPrescr.CurrentWardId = prescriptionDetails.OriginatingWardId Then
                                        ' When the target's current ward differs from the new
                                        ' request's originating ward, the target moves to that
                                        ' ward. Its dispensary is also switched to the newly
                                        ' chosen one, unless the target's originating ward is a
                                        ' discharge lounge.
                                        existingPrescr.CurrentWardId = prescriptionDetails.OriginatingWardId
                                        If Not existingPrescr.OriginatingWard.IsDischargeLounge Then
                                            Try
                                                If logThis Then
                                                    Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Amending Dispensary on first outstanding Prescription (" & existingPrescr.PrescriptionID.ToString & ") to " & prescriptionDetails.DispensaryId.ToString & " as First Outstanding Current WardID (" & existingPrescr.OriginatingWardId.ToString &
                                                                                                                 ") did not match OriginalWardID (" & prescriptionDetails.OriginatingWardId.ToString &
                                                                                                                 ") for Prescription for Patient " &
                                                                                                                 prescriptionDetails.Patients(0).LocalID &
                                                                                                                 " requested at " &
                                                                                                                 prescriptionDetails.Requested.ToString))
                                                End If
                                            Catch ex As Exception

                                            End Try

                                            existingPrescr.DispensaryId = prescriptionDetails.DispensaryId 'amended on first outstanding prescription if required
                                        End If
                                    End If
                                    existingPrescrs.Add(existingPrescr)
                                    ' Setting the state to Modified makes the context write every
                                    ' scalar property of the target on save, not only the ones
                                    ' changed here.
                                    _context.Entry(existingPrescr).State = EntityState.Modified
                                Else
                                    ' reduce the number of items by those already on the existing prescriptions
                                    Dim existingNoOfItems As Integer = (From p In existingPrescrs
                                                                        From pa In p.Patients
                                                                        Select pa.NoOfItems).Sum
                                    Dim existingNoOfItemsDispensed As Integer = (From p In existingPrescrs
                                                                                 From pa In p.Patients
                                                                                 Select pa.NoOfItemsDispensed).Sum
                                    ' There is no usable target, so the new prescription is added
                                    ' with its counts reduced by what the candidates already hold.
                                    ' NoOfItems never goes below 1 and NoOfItemsDispensed never
                                    ' below 0. For example, with a request for 5 items and
                                    ' candidates holding 3, the result is 2; if the candidates
                                    ' hold 7, the result is 1.
                                    If existingNoOfItems > -1 Then
                                        prescriptionDetails.Patients(0).NoOfItems = If(prescriptionDetails.Patients(0).NoOfItems - existingNoOfItems < 1, 1, prescriptionDetails.Patients(0).NoOfItems - existingNoOfItems)
                                    End If
                                    If existingNoOfItemsDispensed > -1 Then
                                        prescriptionDetails.Patients(0).NoOfItemsDispensed = If(prescriptionDetails.Patients(0).NoOfItemsDispensed - existingNoOfItemsDispensed < 0, 0, prescriptionDetails.Patients(0).NoOfItemsDispensed - existingNoOfItemsDispensed)
                                    End If
                                    existingPrescrs.Clear()
                                    ' Types that never start on e-prescribing are forced to
                                    ' Pending here, even when the caller asked to start. start is
                                    ' cleared as well, so no start event is recorded later.
                                    If prescriptionDetails.PrescriptionType.EPrescribeStartType = PTSModels.PrescriptionType.EPrescribeStartTypes.Never Then
                                        start = False
                                        prescriptionDetails.Status = PTSModels.Prescription.PrescriptionStatus.Pending
                                    End If
                                    _context.Prescriptions.Add(prescriptionDetails)
                                End If
                            Else

                                ' Merge for drug-bearing types. existingPrescr defaults to the new
                                ' prescription and is replaced by whichever candidate absorbs the
                                ' request; patientMatch records whether any candidate did.
                                ' amendDoses is set once for the whole loop and never reset, so a
                                ' False from one candidate stays False for all the rest.
                                Dim patientMatch As Boolean = False
                                Dim existingPrescr As PTSModels.Prescription = prescriptionDetails
                                Dim amendDoses As Boolean = True

                                For Each existingPrescription In existingPrescrs

                                    ' Each candidate is reloaded with full details, and all
                                    ' changes are made on this loaded instance, which is the one
                                    ' later marked Modified. The request is read as one patient
                                    ' with one drug, through Patients(0).Drugs(0), and the
                                    ' candidate is read through its first patient.
                                    Dim existingDetails As PTSModels.Prescription = _context.GetPrescriptionDetails(existingPrescription.PrescriptionID, "", False)
                                    Dim drugExists As Boolean = False
                                    Dim existingDrug As PTSModels.PatientDrug
                                    'assume no more than one patient on a prescription request
                                    If Not IsNothing(prescriptionDetails.Patients(0).Drugs(0).uniqueDrugID) AndAlso prescriptionDetails.Patients(0).Drugs(0).uniqueDrugID <> "" Then
                                        ' A non-empty uniqueDrugID narrows the match to that exact
                                        ' drug instance and sets drugExists, which later decides
                                        ' how a frequency change is handled. An empty uniqueDrugID
                                        ' matches any entry with the same DrugID.
                                        drugExists = True
                                        existingDrug = existingDetails.Patients(0).Drugs.Where(Function(d) d.DrugID = prescriptionDetails.Patients(0).Drugs(0).DrugID AndAlso d.uniqueDrugID = prescriptionDetails.Patients(0).Drugs(0).uniqueDrugID).FirstOrDefault
                                    Else
                                        drugExists = False
                                        existingDrug = existingDetails.Patients(0).Drugs.Where(Function(d) d.DrugID = prescriptionDetails.Patients(0).Drugs(0).DrugID).FirstOrDefault
                                    End If
                                    ' A candidate that does not hold the drug is passed over. The
                                    ' drug may still be added to the first outstanding candidate
                                    ' after the loop.
                                    If Not IsNothing(existingDrug) Then ' this finds the Patient and drug being prescribed for
                                        ' Case 1: Same drug and dose frequency exists on the existing prescription so don't add to a new prescription;
                                        '         only the number of doses dispensed is amended (with an audit record).
                                        ' Case 2: Same drug with a different DoseFrequency - amend the dose frequency on the existing prescription.
                                        If existingDetails.PrescriptionType.ShowDoseFrequency Then
                                            ' Case 1: same drug and same frequency. A cancelled
                                            ' candidate is skipped when the request was made after
                                            ' the cancellation, so the drug can be prescribed
                                            ' again, while an earlier request that only arrives
                                            ' now is still merged. For example, if the candidate
                                            ' was cancelled at 10:00, a request made at 11:00 is
                                            ' skipped and a request made at 09:00 merges.
                                            If existingDetails.Patients(0).Drugs.Where(Function(d) d.DrugID = prescriptionDetails.Patients(0).Drugs(0).DrugID AndAlso d.DoseFrequency = prescriptionDetails.Patients(0).Drugs(0).DoseFrequency).Count > 0 Then
                                                ' If the existing prescription was cancelled before this request then the new prescription takes precedence
                                                If existingDetails.Status = PTSModels.Prescription.PrescriptionStatus.Cancelled Then
                                                    If prescriptionDetails.Requested > existingDetails.Cancelled Then
                                                        patientMatch = False
                                                        If logThis Then
                                                            Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Found Drug " &
                                                                                                                 prescriptionDetails.Patients(0).Drugs(0).DrugID &
                                                                                                                 " on existing Prescription (" & existingDetails.PrescriptionID.ToString & ") which was cancelled before this request: Prescription will be added to Ward " &
                                                                                                                 prescriptionDetails.CurrentWard.Description &
                                                                                                                 " for Patient " &
                                                                                                                 prescriptionDetails.Patients(0).LocalID &
                                                                                                                 " requested at " &
                                                                                                                 prescriptionDetails.Requested.ToString))
                                                        End If
                                                        ' This Continue For moves on to the next candidate,
                                                        ' and patientMatch is cleared even if an earlier
                                                        ' candidate had matched.
                                                        Continue For
                                                    End If
                                                End If
                                                ' This path has no Exit For, so later candidates are
                                                ' still examined. A later match replaces
                                                ' existingPrescr, which means the last matching
                                                ' candidate becomes the target.
                                                existingPrescr = existingDetails
                                                patientMatch = True

                                                ' This handles a change in dispensed doses when the
                                                ' candidate is not past cutoff. If an audit of
                                                ' NoOfDosesDispensed for this drug row already
                                                ' exists, dated at or after this request, the
                                                ' request is older than the recorded change and the
                                                ' dose is left alone. Otherwise an audit dated at
                                                ' Requested is added and the amendment goes ahead.
                                                ' For example, with the latest audit at 12:00, a
                                                ' request at 11:30 changes nothing, while a request
                                                ' at 12:30 is audited and amended.
                                                If prescriptionDetails.Patients(0).Drugs(0).NoOfDosesDispensed <> existingDrug.NoOfDosesDispensed And Not existingPrescr.ReachedEPrescribeCutoff Then
                                                    ' only audit if no later amendment has already been recorded
                                                    If _context.PrescriptionChangeAudits.Where(Function(c) c.EntityChanged = "PatientDrugs" And c.EntityID = existingDrug.PatientDrugID And c.FieldChanged = "NoOfDosesDispensed").Count <> 0 AndAlso
                                                        prescriptionDetails.Requested <= _context.PrescriptionChangeAudits.Where(Function(c) c.EntityChanged = "PatientDrugs" And c.EntityID = existingDrug.PatientDrugID And c.FieldChanged = "NoOfDosesDispensed").Select(Function(c) c.DateOfChange).Max Then
                                                        amendDoses = False
                                                    Else
                                                        _context.PrescriptionChangeAudits.Add(New PTSModels.PrescriptionChangeAudit With {.DateOfChange = prescriptionDetails.Requested,
                                                                                                                                        .EntityChanged = "PatientDrugs",
                                                                                                                                        .EntityID = existingDrug.PatientDrugID,
                                                                                                                                        .FieldChanged = "NoOfDosesDispensed",
                                                                                                                                        .NewValue = CStr(prescriptionDetails.Patients(0).Drugs(0).NoOfDosesDispensed),
                                                                                                                                        .OldValue = CStr(existingDrug.NoOfDosesDispensed),
                                                                                                                                        .PrescriptionID = existingDetails.PrescriptionID,
                                                                                                                                        .TypeOfChange = PTSModels.PrescriptionChangeAudit.ChangeTypes.Amendment,
                                                                                                                                        .UserID = prescriptionDetails.RequestedBy
                                                                                                                                    })
                                                    End If
                                                Else
                                                    ' Either the dispensed doses are unchanged or the
                                                    ' candidate is past cutoff, so there is nothing to
                                                    ' amend.
                                                    amendDoses = False
                                                End If

                                                ' The amendment is applied to every matching drug
                                                ' row on the target. Rows are selected by DrugID,
                                                ' plus DoseFrequency when the request has one, plus
                                                ' uniqueDrugID where the branch uses it. ToList
                                                ' takes the matches before any row is changed.
                                                If amendDoses Then
                                                    If IsNothing(prescriptionDetails.Patients(0).Drugs(0).DoseFrequency) Then
                                                        If IsNothing(prescriptionDetails.Patients(0).Drugs(0).uniqueDrugID) OrElse prescriptionDetails.Patients(0).Drugs(0).uniqueDrugID = "" Then
                                                            For Each drug In existingPrescr.Patients(0).Drugs.Where(Function(d) d.DrugID = prescriptionDetails.Patients(0).Drugs(0).DrugID).ToList
                                                                drug.NoOfDosesDispensed = prescriptionDetails.Patients(0).Drugs(0).NoOfDosesDispensed
                                                            Next
                                                        Else
                                                            For Each drug In existingPrescr.Patients(0).Drugs.Where(Function(d) d.DrugID = prescriptionDetails.Patients(0).Drugs(0).DrugID AndAlso d.uniqueDrugID = prescriptionDetails.Patients(0).Drugs(0).uniqueDrugID).ToList
                                                                drug.NoOfDosesDispensed = prescriptionDetails.Patients(0).Drugs(0).NoOfDosesDispensed
                                                            Next
                                                        End If
                                                    Else
                                                        If IsNothing(prescriptionDetails.Patients(0).Drugs(0).uniqueDrugID) Then
                                                            For Each drug In existingPrescr.Patients(0).Drugs.Where(Function(d) d.DoseFrequency = prescriptionDetails.Patients(0).Drugs(0).DoseFrequency AndAlso d.DrugID = prescriptionDetails.Patients(0).Drugs(0).DrugID).ToList
                                                                drug.NoOfDosesDispensed = prescriptionDetails.Patients(0).Drugs(0).NoOfDosesDispensed
                                                            Next
                                                        Else
                                                            For Each drug In existingPrescr.Patients(0).Drugs.Where(Function(d) d.DoseFrequency = prescriptionDetails.Patients(0).Drugs(0).DoseFrequency AndAlso d.DrugID = prescriptionDetails.Patients(0).Drugs(0).DrugID AndAlso d.uniqueDrugID = prescriptionDetails.Patients(0).Drugs(0).uniqueDrugID).ToList
                                                                drug.NoOfDosesDispensed = prescriptionDetails.Patients(0).Drugs(0).NoOfDosesDispensed
                                                            Next
                                                        End If
                                                    End If
                                                End If
                                                If logThis Then
                                                    Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Found Drug " &
                                                                                                                     prescriptionDetails.Patients(0).Drugs(0).DrugID &
                                                                                                                     " on existing Prescription (" & existingDetails.PrescriptionID.ToString & ") so ignoring addition for Ward " &
                                                                                                                     prescriptionDetails.CurrentWard.Description &
                                                                                                                     " for Prescription for Patient " &
                                                                                                                     prescriptionDetails.Patients(0).LocalID &
                                                                                                                     " requested at " &
                                                                                                                     prescriptionDetails.Requested.ToString))
                                                End If
                                            Else
                                                ' Same drug but a different dose frequency
                                                For Each existingDoseDrug In existingDetails.Patients(0).Drugs.Where(Function(d) d.DrugID = prescriptionDetails.Patients(0).Drugs(0).DrugID).ToList
                                                    ' Case 2: same drug with a different frequency,
                                                    ' checked for each existing copy of the drug. If any
                                                    ' PatientDrugs audit on this drug row has an
                                                    ' OldValue equal to the requested frequency, the
                                                    ' frequency was already changed away from that
                                                    ' value. The request is then treated as already
                                                    ' handled, not as a change back. For example, after
                                                    ' an audited change from BD to TDS, a later BD
                                                    ' request does not revert it.
                                                    Dim doseFrequency As String = prescriptionDetails.Patients(0).Drugs(0).DoseFrequency
                                                    If _context.PrescriptionChangeAudits.Where(Function(c) c.EntityChanged = "PatientDrugs" And c.EntityID = existingDoseDrug.PatientDrugID And c.OldValue = doseFrequency).Count > 0 Then
                                                        ' the dose frequency was already amended from this value
                                                        If existingDetails.Status = PTSModels.Prescription.PrescriptionStatus.Cancelled Then
                                                            If prescriptionDetails.Requested > existingDetails.Cancelled Then
                                                                patientMatch = False
                                                                If logThis Then
                                                                    Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Found Drug " &
                                                                                                                         prescriptionDetails.Patients(0).Drugs(0).DrugID &
                                                                                                                         " on existing Prescription (" & existingDetails.PrescriptionID.ToString & ") which was cancelled before this request: Prescription will be added to Ward " &
                                                                                                                         prescriptionDetails.CurrentWard.Description &
                                                                                                                         " for Patient " &
                                                                                                                         prescriptionDetails.Patients(0).LocalID &
                                                                                                                         " requested at " &
                                                                                                                         prescriptionDetails.Requested.ToString))
                                                                End If
                                                                ' The same cancellation rule as in Case 1 applies,
                                                                ' but this Continue For moves to the next copy of
                                                                ' the drug on the same candidate, not to the next
                                                                ' candidate.
                                                                Continue For
                                                            End If
                                                        End If
                                                        existingPrescr = existingDetails
                                                        patientMatch = True
                                                        ' Dispensed doses are updated here only when all of
                                                        ' these hold: the candidate is not past cutoff; the
                                                        ' new value differs from both NoOfDoses and
                                                        ' NoOfDosesDispensed of existingDrug; and no
                                                        ' NoOfDosesDispensed audit is dated after this
                                                        ' request. existingDrug is the drug row found
                                                        ' earlier for the candidate, not the row of this
                                                        ' iteration.
                                                        If Not existingDetails.ReachedEPrescribeCutoff AndAlso prescriptionDetails.Patients(0).Drugs(0).NoOfDosesDispensed <> existingDrug.NoOfDoses AndAlso prescriptionDetails.Patients(0).Drugs(0).NoOfDosesDispensed <> existingDrug.NoOfDosesDispensed Then
                                                            If Not _context.PrescriptionChangeAudits.Any(Function(aa) aa.EntityChanged = "PatientDrugs" And aa.FieldChanged = "NoOfDosesDispensed" And aa.EntityID = existingDrug.PatientDrugID And aa.DateOfChange > prescriptionDetails.Requested) Then
                                                                _context.PrescriptionChangeAudits.Add(New PTSModels.PrescriptionChangeAudit With {.DateOfChange = prescriptionDetails.Requested,
                                                                                                                                                .EntityChanged = "PatientDrugs",
                                                                                                                                                .EntityID = existingDrug.PatientDrugID,
                                                                                                                                                .FieldChanged = "NoOfDosesDispensed",
                                                                                                                                                .NewValue = CStr(prescriptionDetails.Patients(0).Drugs(0).NoOfDosesDispensed),
                                                                                                                                                .OldValue = CStr(existingDrug.NoOfDosesDispensed),
                                                                                                                                                .PrescriptionID = existingDetails.PrescriptionID,
                                                                                                                                                .TypeOfChange = PTSModels.PrescriptionChangeAudit.ChangeTypes.Amendment,
                                                                                                                                                .UserID = prescriptionDetails.RequestedBy
                                                                                                                                            })
                                                                For Each drug In existingPrescr.Patients(0).Drugs.Where(Function(d) d.DrugID = prescriptionDetails.Patients(0).Drugs(0).DrugID).ToList
                                                                    drug.NoOfDosesDispensed = prescriptionDetails.Patients(0).Drugs(0).NoOfDosesDispensed
                                                                Next
                                                            End If
                                                        End If
                                                        If logThis Then
                                                            Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Found Drug " &
                                                                                                                             prescriptionDetails.Patients(0).Drugs(0).DrugID &
                                                                                                                             " on existing Prescription (" & existingDetails.PrescriptionID.ToString & ") where Dose Frequency was amended so ignoring addition for Ward " &
                                                                                                                             prescriptionDetails.CurrentWard.Description &
                                                                                                                             " for Prescription for Patient " &
                                                                                                                             prescriptionDetails.Patients(0).LocalID &
                                                                                                                             " requested at " &
                                                                                                                             prescriptionDetails.Requested.ToString))
                                                        End If
                                                    Else
                                                        ' No earlier change away from this frequency was
                                                        ' found. With a uniqueDrugID, the frequency is
                                                        ' changed outright when it differs and the candidate
                                                        ' is not past cutoff, and the audit is dated Now
                                                        ' rather than Requested. Exit For leaves only the
                                                        ' inner loop over drug copies; the candidate loop
                                                        ' carries on.
                                                        If drugExists Then
                                                            If existingDoseDrug.DoseFrequency <> doseFrequency And Not existingDetails.ReachedEPrescribeCutoff Then
                                                                _context.PrescriptionChangeAudits.Add(New PTSModels.PrescriptionChangeAudit With {.DateOfChange = DateTime.Now,
                                                                                                                                                .EntityChanged = "PatientDrugs",
                                                                                                                                                .EntityID = existingDrug.PatientDrugID,
                                                                                                                                                .FieldChanged = "DoseFrequency",
                                                                                                                                                .NewValue = prescriptionDetails.Patients(0).Drugs(0).DoseFrequency,
                                                                                                                                                .OldValue = existingDoseDrug.DoseFrequency,
                                                                                                                                                .PrescriptionID = existingDetails.PrescriptionID,
                                                                                                                                                .TypeOfChange = PTSModels.PrescriptionChangeAudit.ChangeTypes.Amendment,
                                                                                                                                                .UserID = prescriptionDetails.RequestedBy
                                                                                                                                            })
                                                                existingDoseDrug.DoseFrequency = prescriptionDetails.Patients(0).Drugs(0).DoseFrequency
                                                                existingPrescr = existingDetails
                                                                patientMatch = True
                                                                Exit For
                                                            End If
                                                        ElseIf existingDoseDrug.DoseFrequency <> doseFrequency Then
                                                            If Not existingDetails.ReachedEPrescribeCutoff Then
                                                                If existingDoseDrug.Patient.Prescription.RequestedBy <> prescriptionDetails.RequestedBy Then
                                                                    _context.PrescriptionChangeAudits.Add(New PTSModels.PrescriptionChangeAudit With {.DateOfChange = DateTime.Now,
                                                                                                                                                    .EntityChanged = "PatientDrugs",
                                                                                                                                                    .EntityID = existingDrug.PatientDrugID,
                                                                                                                                                    .FieldChanged = "DoseFrequency",
                                                                                                                                                    .NewValue = prescriptionDetails.Patients(0).Drugs(0).DoseFrequency,
                                                                                                                                                    .OldValue = existingDoseDrug.DoseFrequency,
                                                                                                                                                    .PrescriptionID = existingDetails.PrescriptionID,
                                                                                                                                                    .TypeOfChange = PTSModels.PrescriptionChangeAudit.ChangeTypes.Amendment,
                                                                                                                                                    .UserID = prescriptionDetails.RequestedBy
                                                                                                                                                })
                                                                    existingDoseDrug.DoseFrequency = prescriptionDetails.Patients(0).Drugs(0).DoseFrequency
                                                                    existingPrescr = existingDetails
                                                                    patientMatch = True
                                                                    Exit For
                                                                End If
                                                            Else
                                                                existingPrescr = existingDetails
                                                                patientMatch = True
                                                                Exit For
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        Else
                                            'handle no doseFrequency cases - match on drugID only
                                            existingPrescr = existingDetails
                                            ' Types that do not show a frequency match on the drug
                                            ' alone. Unlike Case 1, this path ends with Exit For,
                                            ' so the first candidate holding the drug becomes the
                                            ' target.
                                            patientMatch = True
                                            If prescriptionDetails.Patients(0).Drugs(0).NoOfDosesDispensed <> existingDrug.NoOfDosesDispensed Then
                                                If Not existingDetails.ReachedEPrescribeCutoff Then
                                                    ' The same stale-audit rule as in Case 1 applies: a
                                                    ' recorded change dated at or after this request
                                                    ' blocks the amendment.
                                                    If _context.PrescriptionChangeAudits.Where(Function(c) c.EntityChanged = "PatientDrugs" And c.EntityID = existingDrug.PatientDrugID And c.FieldChanged = "NoOfDosesDispensed").Count <> 0 AndAlso
                                                        prescriptionDetails.Requested <= _context.PrescriptionChangeAudits.Where(Function(c) c.EntityChanged = "PatientDrugs" And c.EntityID = existingDrug.PatientDrugID And c.FieldChanged = "NoOfDosesDispensed").Select(Function(c) c.DateOfChange).Max Then
                                                        amendDoses = False
                                                    Else
                                                        ' Add the audit record on the existing prescription
                                                        _context.PrescriptionChangeAudits.Add(New PTSModels.PrescriptionChangeAudit With {.DateOfChange = prescriptionDetails.Requested,
                                                                                                                                        .EntityChanged = "PatientDrugs",
                                                                                                                                        .EntityID = existingDrug.PatientDrugID,
                                                                                                                                        .FieldChanged = "NoOfDosesDispensed",
                                                                                                                                        .NewValue = CStr(prescriptionDetails.Patients(0).Drugs(0).NoOfDosesDispensed),
                                                                                                                                        .OldValue = CStr(existingDrug.NoOfDosesDispensed),
                                                                                                                                        .PrescriptionID = existingDetails.PrescriptionID,
                                                                                                                                        .TypeOfChange = PTSModels.PrescriptionChangeAudit.ChangeTypes.Amendment,
                                                                                                                                        .UserID = prescriptionDetails.RequestedBy
                                                                                                                                    })
                                                    End If
                                                Else
                                                    ' Past cutoff with a different dispensed count, the
                                                    ' candidate becomes the target and the loop ends at
                                                    ' once. Neither the amendment nor the trace below
                                                    ' runs.
                                                    existingPrescr = existingDetails
                                                    patientMatch = True
                                                    Exit For
                                                End If
                                            End If
                                            ' Any error while amending is ignored, and the match
                                            ' still stands.
                                            If amendDoses Then
                                                Try
                                                    If IsNothing(prescriptionDetails.Patients(0).Drugs(0).uniqueDrugID) Then
                                                        For Each drug In existingPrescr.Patients(0).Drugs.Where(Function(d) d.DrugID = prescriptionDetails.Patients(0).Drugs(0).DrugID).ToList
                                                            drug.NoOfDosesDispensed = prescriptionDetails.Patients(0).Drugs(0).NoOfDosesDispensed
                                                        Next
                                                    Else
                                                        For Each drug In existingPrescr.Patients(0).Drugs.Where(Function(d) d.DrugID = prescriptionDetails.Patients(0).Drugs(0).DrugID AndAlso d.uniqueDrugID = prescriptionDetails.Patients(0).Drugs(0).uniqueDrugID).ToList
                                                            drug.NoOfDosesDispensed = prescriptionDetails.Patients(0).Drugs(0).NoOfDosesDispensed
                                                        Next
                                                    End If
                                                Catch ex As Exception

                                                End Try
                                            End If
                                            If logThis Then
                                                Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Found Drug " &
                                                                                                                 prescriptionDetails.Patients(0).Drugs(0).DrugID &
                                                                                                                 " on existing Prescription (" & existingDetails.PrescriptionID.ToString & ") so ignoring addition for Ward " &
                                                                                                                 prescriptionDetails.CurrentWard.Description &
                                                                                                                 " for Prescription for Patient " &
                                                                                                                 prescriptionDetails.Patients(0).LocalID &
                                                                                                                 " requested at " &
                                                                                                                 prescriptionDetails.Requested.ToString))
                                            End If
                                            Exit For
                                        End If
                                    End If
                                Next
                                ' No candidate absorbed the request. The drug is appended to the
                                ' first candidate that is not past cutoff and whose current type
                                ' matches, taken from the search results rather than from a
                                ' reloaded copy. If there is no such candidate, a new prescription
                                ' is added instead.
                                If Not patientMatch Then
                                    ' No existing drug on existing prescription and patient - try adding to first outstanding prescription
                                    Dim applyDrugPrescriptionDetails As PTSModels.Prescription = existingPrescrs.Where(Function(p) Not p.ReachedEPrescribeCutoff AndAlso p.PrescriptionTypeId = prescriptionDetails.PrescriptionTypeId).FirstOrDefault

                                    If Not IsNothing(applyDrugPrescriptionDetails) Then
                                        ' The new drug row copies the request's doses, frequency
                                        ' and uniqueDrugID, and it belongs to the target's first
                                        ' patient.
                                        applyDrugPrescriptionDetails.Patients(0).Drugs.Add(New PTSModels.PatientDrug _
                                                                                               With {.NoOfDoses = prescriptionDetails.Patients(0).Drugs(0).NoOfDoses,
                                                                                                     .NoOfDosesDispensed = prescriptionDetails.Patients(0).Drugs(0).NoOfDosesDispensed,
                                                                                                     .DrugID = prescriptionDetails.Patients(0).Drugs(0).DrugID,
                                                                                                     .PatientID = applyDrugPrescriptionDetails.Patients(0).PatientID,
                                                                                                     .DoseFrequency = prescriptionDetails.Patients(0).Drugs(0).DoseFrequency,
                                                                                                     .uniqueDrugID = prescriptionDetails.Patients(0).Drugs(0).uniqueDrugID.ToString})
                                        existingPrescrs.Clear()
                                        If logThis Then
                                            Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Added Drug " &
                                                                                                                     prescriptionDetails.Patients(0).Drugs(0).DrugID &
                                                                                                                     " to first Outstanding Prescription (" & applyDrugPrescriptionDetails.PrescriptionID.ToString & ") for Ward " &
                                                                                                                     prescriptionDetails.CurrentWard.Description &
                                                                                                                     " for Prescription for Patient " &
                                                                                                                     prescriptionDetails.Patients(0).LocalID &
                                                                                                                     " requested at " &
                                                                                                                     prescriptionDetails.Requested.ToString))
                                        End If
                                        ' This is the same ward and dispensary move as for types
                                        ' without drugs, keyed on the target's originating ward
                                        ' being a discharge lounge.
                                        If mergeMode And Not applyDrugPrescriptionDetails.CurrentWardId = prescriptionDetails.OriginatingWardId Then
                                            applyDrugPrescriptionDetails.CurrentWardId = prescriptionDetails.OriginatingWardId
                                            If Not applyDrugPrescriptionDetails.OriginatingWard.IsDischargeLounge Then
                                                If logThis Then
                                                    Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Amending Dispensary on first outstanding Prescription (" & applyDrugPrescriptionDetails.PrescriptionID.ToString & ") to " & prescriptionDetails.DispensaryId.ToString & " as First Outstanding Current WardID (" & applyDrugPrescriptionDetails.OriginatingWardId.ToString &
                                                                                                                 ") did not match OriginalWardID (" & prescriptionDetails.OriginatingWardId.ToString &
                                                                                                                 ") for Prescription for Patient " &
                                                                                                                 prescriptionDetails.Patients(0).LocalID &
                                                                                                                 " requested at " &
                                                                                                                 prescriptionDetails.Requested.ToString))
                                                End If

                                                applyDrugPrescriptionDetails.DispensaryId = prescriptionDetails.DispensaryId
                                            End If
                                        End If

                                        existingPrescrs.Add(applyDrugPrescriptionDetails)
                                        _context.Entry(applyDrugPrescriptionDetails).State = EntityState.Modified

                                    Else
                                        ' Every candidate is past cutoff or has another current
                                        ' type, so the request becomes a new prescription.
                                        existingPrescrs.Clear()
                                        _context.Prescriptions.Add(prescriptionDetails)
                                    End If
                                Else
                                    ' Maybe update currentWardID to originating if earlier
                                    existingPrescrs.Clear()
                                    ' A match was found, so the target may move to the new
                                    ' originating ward. Its dispensary is switched only while it
                                    ' has fewer than two events that are not waiting. For example,
                                    ' with only the creation event the count is 1 and the
                                    ' dispensary is switched; with creation plus a start event the
                                    ' count is 2 and it is kept.
                                    If mergeMode And Not existingPrescr.CurrentWardId = prescriptionDetails.OriginatingWardId Then
                                        existingPrescr.CurrentWardId = prescriptionDetails.OriginatingWardId
                                        If existingPrescr.Events.Where(Function(e) Not e.IsWaiting).Count < 2 Then ' if no other activities have happened then amend the Dispensary
                                            If logThis Then
                                                Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Amending Dispensary on existing Prescription (" & existingPrescr.PrescriptionID.ToString & ") to " & prescriptionDetails.DispensaryId.ToString & " as Existing Current WardID (" & existingPrescr.OriginatingWardId.ToString &
                                                                                                                 ") did not match OriginalWardID (" & prescriptionDetails.OriginatingWardId.ToString &
                                                                                                                 ") for Prescription for Patient " &
                                                                                                                 prescriptionDetails.Patients(0).LocalID &
                                                                                                                 " requested at " &
                                                                                                                 prescriptionDetails.Requested.ToString))
                                            End If

                                            existingPrescr.DispensaryId = prescriptionDetails.DispensaryId
                                        End If
                                    End If
                                    existingPrescrs.Add(existingPrescr)
                                    _context.Entry(existingPrescr).State = EntityState.Modified
                                End If
                            End If

                        Else
                            ' a prescription doesn't exist for this patient
                            _context.Prescriptions.Add(prescriptionDetails)
                        End If

                    End If
                    ' Pending changes are traced before the save, while an unsaved prescription
                    ' still has PrescriptionID 0; that is how created and amended entries are told
                    ' apart. Only entries whose type name is exactly PTSModels.Prescription are
                    ' listed, so audit rows and drug rows do not appear. A request that produced
                    ' no prescription entry is traced as well.
                    Try
                        If logThis Then
                            Dim strOutput As String = ""
                            For Each changeEntity In _context.ChangeTracker.Entries
                                If changeEntity.Entity.GetType.FullName = "PTSModels.Prescription" Then
                                    Dim strOut As String = ""
                                    strOut &= "DispensaryID: " & CType(changeEntity.Entity, PTSModels.Prescription).DispensaryId & ", "
                                    strOut &= "Requested: " & CType(changeEntity.Entity, PTSModels.Prescription).Requested.ToString & ", "
                                    strOut &= "OriginatingWardId: " & CType(changeEntity.Entity, PTSModels.Prescription).OriginatingWardId & ", "
                                    strOut &= "CurrentWardId: " & CType(changeEntity.Entity, PTSModels.Prescription).CurrentWardId & ", "
                                    strOut &= "PrescriptionTypeId: " & CType(changeEntity.Entity, PTSModels.Prescription).PrescriptionTypeId & ", "
                                    strOut &= "OriginalPrescriptionTypeId: " & CType(changeEntity.Entity, PTSModels.Prescription).OriginalPrescriptionTypeId & ", "
                                    If CType(changeEntity.Entity, PTSModels.Prescription).PrescriptionID = 0 Then
                                        strOutput &= "Prescripion created (" & strOut & "); "
                                    Else
                                        strOutput &= "Prescription " & CType(changeEntity.Entity, PTSModels.Prescription).PrescriptionID & " amended (" & strOut & "); "
                                    End If
                                End If
                            Next
                            If strOutput = "" Then
                                If Not IsNothing(prescriptionDetails.Patients) AndAlso prescriptionDetails.Patients.Count > 0 Then
                                    Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Prescription for Patient " &
                                              prescriptionDetails.Patients(0).LocalID &
                                              " requested at " &
                                              prescriptionDetails.Requested.ToString & " generated NO Entity changes."))
                                Else
                                    Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Prescription with no patient details requested at " &
                                              prescriptionDetails.Requested.ToString & " generated NO Entity changes."))
                                End If
                            Else
                                If Not IsNothing(prescriptionDetails.Patients) AndAlso prescriptionDetails.Patients.Count > 0 Then
                                    Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Prescription for Patient " &
                                              prescriptionDetails.Patients(0).LocalID &
                                              " requested at " &
                                              prescriptionDetails.Requested.ToString & " generated the following Entity changes: " & strOutput))
                                Else
                                    Elmah.ErrorSignal.FromCurrentContext.Raise(New System.Web.HttpException("Prescription with no patient details requested at " &
                                              prescriptionDetails.Requested.ToString & " generated the following Entity changes: " & strOutput))
                                End If
                            End If

                        End If
                        ' A single SaveChanges commits the new or modified prescription, its
                        ' patients and drugs, and any audit rows together. Entity Framework
                        ' assigns database keys on save, so PrescriptionID is valid for every step
                        ' after this.
                        _context.SaveChanges()
                    Catch ex As Exception
                        ' A failed save returns straight away, and none of the notes, events or
                        ' status changes that follow are run.
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                        response.ResponseText = "Error saving database updates: " & ex.Message
                        response.ResponseScannerText = "Error|saving|database|updates" & ex.Message
                        response.WasError = True
                        Return response
                    End Try
                    ' These are the trigger notes for the target prescription's type:
                    ' Start-trigger notes when it is being started, and Creation-trigger notes
                    ' otherwise.
                    Dim existingNotes As List(Of PTSModels.Note) = _context.getNotesForPrescriptionTypeSendTrigger(If(existingPrescrs.Count = 0, prescriptionDetails.PrescriptionTypeId, existingPrescrs(0).PrescriptionTypeId),
                                                                                                                   If(start, PTSModels.PrescriptionTypeNote.SendTriggers.Start, PTSModels.PrescriptionTypeNote.SendTriggers.Creation))

                    ' A trigger note is not added when the caller already sent it or when it is
                    ' already attached to the target. For example, with trigger notes 4, 7 and 9,
                    ' where the caller sent 7 and note 9 is on the prescription, only 4 is added.
                    ' Remove deletes only the first entry with that NoteID.
                    If Not IsNothing(existingNotes) AndAlso existingNotes.Count > 0 Then
                        If Not IsNothing(notes) Then
                            For Each note In notes
                                If existingNotes.Any(Function(n) n.NoteID = note.NoteId) Then
                                    existingNotes.Remove(existingNotes.Where(Function(n) n.NoteID = note.NoteId).FirstOrDefault)
                                End If
                            Next
                        End If

                        Dim notesPrescription As PTSModels.Prescription = If(existingPrescrs.Count = 0, prescriptionDetails, existingPrescrs(0))
                        ' Attached notes are read from the database, so for a new prescription
                        ' this query relies on the ID just assigned by the save.
                        Dim prescriptionNotes As List(Of PTSModels.PrescriptionNote) = _context.PrescriptionNotes.Where(Function(a) a.PrescriptionID = notesPrescription.PrescriptionID).ToList
                        For Each prescriptionNote In prescriptionNotes
                            If existingNotes.Any(Function(n) n.NoteID = prescriptionNote.NoteID) Then
                                existingNotes.Remove(existingNotes.Where(Function(n) n.NoteID = prescriptionNote.NoteID).FirstOrDefault)
                            End If
                        Next

                        If existingNotes.Count > 0 Then
                            If IsNothing(notes) Then
                                notes = New List(Of PTSModels.NoteViewModel)
                            End If
                            For Each note In existingNotes
                                Dim noteText As String = note.Text
                                ' The added notes are dated one second after the target's Started
                                ' time, or after Requested when it was not started, so they sort
                                ' after the creation or start moment.
                                notes.Add(New PTSModels.NoteViewModel With {.NoteId = note.NoteID,
                                                                           .noteDate = If(notesPrescription.Started Is Nothing,
                                                                                          DateAdd(DateInterval.Second, 1, notesPrescription.Requested),
                                                                                          DateAdd(DateInterval.Second, 1, notesPrescription.Started.GetValueOrDefault)),
                                                                           .Text = noteText})
                            Next
                        End If
                    End If

                    ' Every note, whether sent by the caller or added above, is posted through
                    ' NotesController to the target. dateRecorded uses the new request's own
                    ' Started or Requested plus one second, even when the target is an existing
                    ' prescription. signaturePTSUserID is the new request's StartedBy, which is
                    ' Nothing when not started.
                    If Not IsNothing(notes) Then

                        For Each _note In notes
                            Dim targetId As Integer

                            If existingPrescrs.Count = 0 Then
                                targetId = prescriptionDetails.PrescriptionID
                            Else
                                targetId = existingPrescrs(0).PrescriptionID
                            End If

                            Dim note As New PTSModels.PTSAPINote With
                            {
                                .dateRecorded = If(prescriptionDetails.Started Is Nothing, DateAdd(DateInterval.Second, 1, prescriptionDetails.Requested), DateAdd(DateInterval.Second, 1, prescriptionDetails.Started.GetValueOrDefault)),
                                .noteDate = _note.noteDate,
                                .DrugDispensedId = _note.DrugDispensedId,
                                .DrugRequestedId = _note.DrugRequestedId,
                                .noteFreeText = _note.noteFreeText,
                                .NoteId = _note.NoteId,
                                .signaturePTSUserID = prescriptionDetails.StartedBy,
                                .signatureText = _note.signatureText,
                                .signatureType = _note.signatureType,
                                .targetId = targetId,
                                .targetType = PTSModels.TargetTypes.prescription,
                                .Text = _note.Text,
                                .userBarcode = _context.GetBarcodeForUser(prescriptionDetails.RequestedBy)
                            }

                            ' The bracketed tokens in a note's text set requiredNoteDate or
                            ' requestedNoteDate on the posted note. The note's own date is used,
                            ' or the current time when it has none.
                            If _note.Text.Contains("[CHANGEREQUIREDDATE]") Then
                                If Not IsNothing(_note.noteDate) Then
                                    note.requiredNoteDate = _note.noteDate
                                Else
                                    note.requiredNoteDate = DateTime.Now
                                End If
                            End If

                            If _note.Text.Contains("[CHANGEREQUESTEDDATE]") Then
                                If Not IsNothing(_note.noteDate) Then
                                    note.requestedNoteDate = _note.noteDate
                                Else
                                    note.requestedNoteDate = DateTime.Now
                                End If
                            End If
                            noteController.PostNote(note)
                        Next
                    End If
                    ' Start handling runs for a new prescription, or for a merge target that is
                    ' still Pending; a target already past Pending gets no start event. The event
                    ' is recorded at the new request's Started time against the target and is
                    ' attributed through the starter's barcode.
                    If start Then

                        If existingPrescrs.Count = 0 OrElse existingPrescrs(0).Status = PTSModels.Prescription.PrescriptionStatus.Pending Then
                            Dim therebyEvent As New PTSModels.PTSAPIEvent With {
                                .activityId = 1,
                                .dateRecorded = prescriptionDetails.Started,
                                .quantity = 1,
                                .targetId = If(existingPrescrs.Count = 0, prescriptionDetails.PrescriptionID, existingPrescrs(0).PrescriptionID),
                                .targetType = PTSModels.TargetTypes.prescription,
                                .userBarcode = _context.GetBarcodeForUser(prescriptionDetails.StartedBy)
                                }
                            ' The status moves to Incomplete only after the event was recorded
                            ' without error. A failed event leaves the status untouched and is not
                            ' reflected in the response.
                            Dim therebyResponse As PTSModels.PTSAPIResponse = eventController.RecordEvent(therebyEvent)
                            If Not therebyResponse.WasError Then
                                ' need to deal with case of waiting start first
                                Dim existingNotes_13 As List(Of PTSModels.Note) = Nothing

                                Dim _notes As New List(Of PTSModels.PTSAPINote)

                                ' This applies only to a new prescription of a type that never
                                ' starts on its own but was started by the caller. Start-trigger
                                ' notes that need no user input are passed along with the status
                                ' change.
                                If existingPrescrs.Count = 0 AndAlso prescriptionDetails.PrescriptionType.EPrescribeStartType = PTSModels.PrescriptionType.EPrescribeStartTypes.Never AndAlso prescriptionDetails.Status = PTSModels.Prescription.PrescriptionStatus.Incomplete Then
                                    existingNotes_13 = _context.getNotesForPrescriptionTypeSendTrigger(prescription.PrescriptionTypeId, PTSModels.PrescriptionTypeNote.SendTriggers.Start)

                                    If Not IsNothing(existingNotes_13) Then
                                        For Each _note In existingNotes_13
                                            'only get notes where user cannot enter any info
                                            If Not _note.RequiresUserInput Then
                                                _notes.Add(New PTSModels.PTSAPINote With
                                                {
                                                    .dateRecorded = prescriptionDetails.Started,
                                                    .NoteId = _note.NoteID,
                                                    .targetId = prescriptionDetails.PrescriptionID,
                                                    .targetType = PTSModels.TargetTypes.prescription,
                                                    .userBarcode = _context.GetBarcodeForUser(prescriptionDetails.StartedBy)
                                                })
                                            End If
                                        Next
                                    End If
                                End If

                                eventController.ChangePrescriptionStatus(CType(therebyEvent.targetId, Integer),
                                                                         PTSModels.Prescription.PrescriptionStatus.Incomplete,
                                                                         therebyEvent.userBarcode,
                                                                         therebyEvent.dateRecorded,
                                                                         _notes,
                                                                         True, False, True, ignoreDuplicateCheck, 0)
                            End If

                        End If

                    End If

                    ' Only apply suspended status update if appropriate
                    If Not IsNothing(notes) AndAlso existingPrescrs.Count = 0 Then
                        ' Only a new prescription can be suspended this way. The first note of
                        ' type Suspension moves it to Suspended one second after Started, for that
                        ' note's SuspendDuration. Started.Value needs a started prescription: on
                        ' an unstarted one it raises, and the catch reports Error creating even
                        ' though the save has already been committed.
                        For Each nt In notes
                            Dim suspendNote As PTSModels.Note = _context.GetNote(nt.NoteId)
                            If suspendNote.NoteType = PTSModels.Note.NoteTypes.Suspension Then

                                eventController.ChangePrescriptionStatus(prescriptionDetails.PrescriptionID,
                                                                         PTSModels.Prescription.PrescriptionStatus.Suspended,
                                                                         _context.GetBarcodeForUser(prescriptionDetails.StartedBy),
                                                                         DateAdd(DateInterval.Second, 1, prescriptionDetails.Started.Value),
                                                                         Nothing,
                                                                         True,
                                                                         True,
                                                                         False,
                                                                         ignoreDuplicateCheck,
                                                                         suspendNote.SuspendDuration)
                                Exit For ' Should only be one suspend note
                            End If
                        Next
                    End If

                    ' NothingToDispense notes are posted only while the target's first patient has
                    ' nothing dispensed, and each one only if it is not already attached. Any
                    ' error here is ignored, so it cannot change the response.
                    Dim catchAllNotes As List(Of PTSModels.Note) = _context.getNotesForPrescriptionTypeSendTrigger(If(existingPrescrs.Count = 0, prescriptionDetails.PrescriptionTypeId, existingPrescrs(0).PrescriptionTypeId), PTSModels.PrescriptionTypeNote.SendTriggers.NothingToDispense)
                    If Not IsNothing(catchAllNotes) AndAlso catchAllNotes.Count > 0 Then
                        Dim catchAllPrescription As PTSModels.Prescription = If(existingPrescrs.Count = 0, prescriptionDetails, existingPrescrs(0))
                        ' Only need to send one catchAllNote if nothing has been dispensed yet (to avoid multiple)
                        Try
                            ' Patients(0) expects the target to have a patient. With none, the
                            ' exception is swallowed by the surrounding Try and no note is sent.
                            If catchAllPrescription.Patients(0).NoOfItemsDispensed = 0 Then
                                For Each note In catchAllNotes
                                    If IsNothing(catchAllPrescription.PrescriptionNotes) OrElse catchAllPrescription.PrescriptionNotes.Where(Function(pn) pn.NoteID = note.NoteID).Count = 0 Then
                                        noteController.PostNote(New PTSModels.PTSAPINote With {.dateRecorded = DateTime.Now, .NoteId = note.NoteID, .targetId = catchAllPrescription.PrescriptionID, .targetType = PTSModels.TargetTypes.prescription, .userBarcode = prescriptionDetails.RequestedByUser.UserName})
                                    End If
                                Next
                            End If

                        Catch ex As Exception
                            'do nothing
                        End Try

                    End If

                    ' The repeat system note is posted at most once per prescription, with {0} in
                    ' its abbreviated text replaced by the repeat date formatted as dd/MM/yyyy.
                    Dim prescrForRepeatCheck As PTSModels.Prescription = If(existingPrescrs.Count = 0, prescriptionDetails, existingPrescrs(0))
                    Try
                        If prescrForRepeatCheck.RepeatDate.HasValue Then
                            Dim _startRepeatNote As PTSModels.Note = _context.GetSystemNote(PTSModels.ApplicationDbContext.SystemNotes.SYSREPEAT)

                            If IsNothing(prescrForRepeatCheck.PrescriptionNotes) OrElse prescrForRepeatCheck.PrescriptionNotes.Where(Function(pn) pn.NoteID = _startRepeatNote.NoteID).Count = 0 Then
                                noteController.PostNote(New PTSModels.PTSAPINote With {.dateRecorded = DateTime.Now, .NoteId = _startRepeatNote.NoteID, .targetId = prescrForRepeatCheck.PrescriptionID, .targetType = PTSModels.TargetTypes.prescription, .userBarcode = prescriptionDetails.RequestedByUser.UserName, .Text = _startRepeatNote.AbbreviatedText.Replace("{0}", prescrForRepeatCheck.RepeatDate.Value.ToString("dd/MM/yyyy"))})
                            End If
                        End If
                    Catch ex As Exception
                        'do nothing
                    End Try

                    ' A merged request reports the changed existing prescription together with its
                    ' ID, and a new one reports creation. In both cases the returned prescription
                    ' is the target, in its simplified form.
                    If existingPrescrs.Count > 0 Then
                        response.ResponseText = My.Resources.DisplayResources.Existing & " " & My.Resources.DisplayResources.Prescription & " (" & existingPrescrs(0).PrescriptionID.ToString & ") changed."
                        response.ResponseScannerText = My.Resources.DisplayResources.Existing & " " & My.Resources.DisplayResources.Prescription & " changed."
                        response.Prescription = _context.GetSimplePrescriptionDetails(existingPrescrs(0), "", True, "", False, False)
                    Else
                        response.ResponseText = My.Resources.DisplayResources.Prescription & " " & My.Resources.DisplayResources.SuccessfullCreation
                        response.ResponseScannerText = My.Resources.DisplayResources.Prescription & My.Resources.DisplayResources.SuccessfullCreationScanner
                        response.Prescription = _context.GetSimplePrescriptionDetails(prescriptionDetails, "", True, "", False, False)
                    End If
                    response.WasError = False

                    ' Only the creation text starts with the Prescription resource, because the
                    ' merge text starts with Existing, so this test means a new, unstarted
                    ' prescription. It records the Pending status and prints a label only when the
                    ' type's PrintLabelStatus includes the Pending flag.
                    If (Not start) AndAlso (response.ResponseText.StartsWith(My.Resources.DisplayResources.Prescription)) Then
                        'creation
                        Dim Printlabel As Boolean = prescriptionDetails.PrescriptionType.PrintLabelStatus.GetValueOrDefault.HasFlag(PTSModels.PrescriptionType.LabelPrintStatus.Pending) AndAlso Not IsNothing(prescriptionDetails.PrescriptionType.PrintLabelStatus)
                        eventController.ChangePrescriptionStatus(prescriptionDetails.PrescriptionID, PTSModels.Prescription.PrescriptionStatus.Pending, prescriptionDetails.RequestedBy, prescriptionDetails.Requested, Nothing, False, False, Printlabel, ignoreDuplicateCheck, 0)
                    End If
                Catch ex As Exception
                    ' An error after SaveChanges is reported as Error creating, but the saved
                    ' prescription and any notes or events already recorded stay in the database.
                    Try
                        Elmah.ErrorSignal.FromCurrentContext.Raise(ex)
                    Catch eex As Exception
                    End Try
                    response.ResponseText = "Error creating " & My.Resources.DisplayResources.Prescription
                    response.ResponseScannerText = "Error|creating|" & My.Resources.DisplayResources.Prescription & "|" & ex.Message
                    response.WasError = True
                End Try
            End Using
            ' This is reached after the second phase, whether it succeeded or its error was caught
            ' and written into the response.
            Return response
        End Function


    End Class
End Namespace
