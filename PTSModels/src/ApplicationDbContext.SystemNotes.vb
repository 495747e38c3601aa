' Nests two enumerations inside the Identity-based database context: one names kinds of
' system-generated notes, the other pins activity names to fixed numbers.
Imports Microsoft.AspNet.Identity.EntityFramework

Partial Public Class ApplicationDbContext
    Inherits IdentityDbContext(Of PTSUser)

    ''' <summary>
    ''' Members have no explicit values, so each takes its position counted from zero; inserting or
    ''' reordering members shifts the number of every member after it.
    ''' </summary>
    Public Enum SystemNotes
        SYSBAGERROR
        SYSBAGOK
        SYSBAGREMOVED
        SYSMANUALCOMPLETE
        SYSMANUALCOLLECT
        SYSMANUALDELIVER
        SYSCHANGEDISPENSARYERROR
        SYSCHANGEDISPENSARYOK
        SYSDRUG
        SYSFIXEDCOMPLETION
        SYSCHANGEDWARDOK
        SYSCHANGEDWARDERROR
        SYSTOFOLLOWTO
        SYSTOFOLLOWFROM
        SYSCHANGETYPE
        SYSCHANGENOITEMSDISP
        SYSCOLLECTIONERROR
        SYSDELIVERYERROR

        SYSCOLLECTED
        SYSDELIVERED

        SYSRENRARIODISCREPANCY

        SYSCHECKOK
        SYSCHECKNOTOK
        SYSATTACH
        SYSREPEAT
        SYSREPEATDATE
    End Enum

    ''' <summary>
    ''' Activities the code names; the IDs are those of the seeded activities.
    ''' </summary>
    Public Enum PTSActivities
        Start = 1
        PrescriptionReturnedUnableDispensed = 2
        PrescriptionCollected = 3
    End Enum
End Class
