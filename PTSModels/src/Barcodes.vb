''' <summary>
''' Enumerations naming barcode target kinds, barcode list categories and barcode page element
''' kinds.
''' </summary>
Public Enum TargetTypes
    None = 0
    Prescription
    Bag
    Ward
    WardGroup
End Enum

Public Enum BarcodeListTypes
    Users = 0
    Activities
    Notes
    Errors
    Suspensions
    WardCollection
    Bag
    Misc
    ''' <summary>
    ''' The explicit 9 skips 8 after Misc (7), so the members after it take 10 onwards.
    ''' </summary>
    NonPresActivities = 9
    Cancellations
    WardGroupCollection
    WardDelivery
    MiscLookup
    CollectionNotes
    DeliveryNotes
    UserDeliveryQRCode
End Enum

Public Enum BarcodePageElementTypes
    Normal = 0
    QR
    Title
    Text
    Line
End Enum
