Imports System.ComponentModel

Namespace WebServicePatientLookup

    ''' <summary>
    ''' Outcome of an asynchronous call whose payload is text, like the generated classes beside it.
    ''' </summary>
    Public Class TextResultCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    Public Class GetClinicsCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class DBMCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class GetOutpatientAppointmentsCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class GetGPsCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class GetGPDetailsCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class GetGPDetails2CompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class GetClinicAppointmentsCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class AddAlterPatientAdmissionCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class DeletePatientAdmissionCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class AddAlterPatientDischargeCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class DeletePatientDischargeCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class GetInpatientAdmissionsCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class GetInpatientWaitingListCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class GetInpatientWaitingListDetailsCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class GetOutpatientWaitingListCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class GetOutpatientWaitingListDetailsCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

    Public Class GetAlertsCompletedEventArgs
        Inherits TextResultCompletedEventArgs
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(results, exception, cancelled, userState)
        End Sub
    End Class

End Namespace
