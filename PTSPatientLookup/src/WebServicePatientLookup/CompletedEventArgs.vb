' The completed-call argument classes that Reference.vb's delegates name; nothing raises them.
Namespace WebServicePatientLookup

    ''' <summary>
    ''' Each class below adds no members to EventArgs, so a handler that receives one gets no result
    ''' data from it; the colons only join the declaration, the inheritance and the end onto one
    ''' line.
    ''' </summary>
    Public Class GetClinicsCompletedEventArgs : Inherits EventArgs : End Class
    Public Class DBMCompletedEventArgs : Inherits EventArgs : End Class
    Public Class GetOutpatientAppointmentsCompletedEventArgs : Inherits EventArgs : End Class
    Public Class GetGPsCompletedEventArgs : Inherits EventArgs : End Class
    Public Class GetGPDetailsCompletedEventArgs : Inherits EventArgs : End Class
    Public Class GetGPDetails2CompletedEventArgs : Inherits EventArgs : End Class
    Public Class GetClinicAppointmentsCompletedEventArgs : Inherits EventArgs : End Class
    ''' <summary>
    ''' Though all of them are empty, each is its own type, so a delegate or handler typed on one of
    ''' them accepts no other, and renaming a class breaks any code that names it.
    ''' </summary>
    Public Class AddAlterPatientAdmissionCompletedEventArgs : Inherits EventArgs : End Class
    Public Class DeletePatientAdmissionCompletedEventArgs : Inherits EventArgs : End Class
    Public Class AddAlterPatientDischargeCompletedEventArgs : Inherits EventArgs : End Class
    Public Class DeletePatientDischargeCompletedEventArgs : Inherits EventArgs : End Class
    Public Class GetInpatientAdmissionsCompletedEventArgs : Inherits EventArgs : End Class
    Public Class GetInpatientWaitingListCompletedEventArgs : Inherits EventArgs : End Class
    Public Class GetInpatientWaitingListDetailsCompletedEventArgs : Inherits EventArgs : End Class
    Public Class GetOutpatientWaitingListCompletedEventArgs : Inherits EventArgs : End Class
    Public Class GetOutpatientWaitingListDetailsCompletedEventArgs : Inherits EventArgs : End Class
    Public Class GetAlertsCompletedEventArgs : Inherits EventArgs : End Class

End Namespace
