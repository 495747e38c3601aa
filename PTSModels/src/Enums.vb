''' <summary>
''' PrescriptionType.PrintTickets holds the number of tickets printed; NoPrint (0) prints none.
''' </summary>
Public Enum TicketStatus
    NoPrint = 0
End Enum
