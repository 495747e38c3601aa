' Describes per-prescription-type configuration: the ordered scanning activities, the permission
' each job role holds, and which notes are sent on which workflow events. Each class pairs integer
' foreign keys with Overridable navigation properties to PrescriptionType and the related entity.
' NotMapped keeps the computed RecordCollected out of storage.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema
Imports Newtonsoft.Json


Public Class PrescriptionTypeScanningSequence

    Property PrescriptionTypeScanningSequenceId As Integer
    Property PrescriptionTypeId As Integer
    ''' <summary>
    ''' Sequence orders the activities within one prescription type, and IsOptional and
    ''' ePrescribeCutOff both default to False.
    ''' </summary>
    Property Sequence As Integer
    Property ActivityId As Integer
    Property IsOptional As Boolean = False
    Property ePrescribeCutOff As Boolean = False


    ' Navigation Properties

    Public Overridable Property Activity As Activity
    Public Overridable Property PrescriptionType As PrescriptionType

End Class

Public Class PrescriptionTypeRolePermission
    Property PrescriptionTypeRolePermissionID As Integer
    Property PrescriptionTypeID As Integer
    Property JobRoleID As Integer
    ''' <summary>
    ''' The members take the implicit values Hidden=0, View=1 and Create=2, so reordering them
    ''' changes what stored integers mean.
    ''' </summary>
    Public Enum PrescriptionTypeRolePermissions
        Hidden
        View
        Create
    End Enum

    Property Permission As PrescriptionTypeRolePermissions
    ' Navigation Properties
    Public Overridable Property PrescriptionType As PrescriptionType
    Public Overridable Property JobRole As JobRole
End Class

Public Class PrescriptionTypeNote
    Property PrescriptionTypeNoteID As Integer
    Property PrescriptionTypeID As Integer
    Property NoteID As Integer

    ''' <summary>
    ''' Display names are the labels shown to users and differ from the member names, so Creation
    ''' shows as "Requested". The StringEnumConverter on SendTrigger writes the member name, such as
    ''' "Creation", to JSON.
    ''' </summary>
    Public Enum SendTriggers
        <Display(Name:="Requested")>
        Creation
        <Display(Name:="Started")>
        Start
        <Display(Name:="Completed")>
        Completion
        <Display(Name:="Collected")>
        Collection
        <Display(Name:="Delivered")>
        Delivery
        <Display(Name:="Restarted")>
        Restart
        <Display(Name:="Dispensary closing")>
        DispensaryClosing
        <Display(Name:="Loaded into Renrario machine")>
        RenrarioLoaded
        <Display(Name:="Collected from Renrario machine")>
        RenrarioCollected
        <Display(Name:="Order updated in Renrario")>
        RenrarioUpdated
        <Display(Name:="Removed from Renrario machine")>
        RenrarioRemoved
        <Display(Name:="Order created in Renrario")>
        RenrarioCreated
        <Display(Name:="Order cancelled in Renrario")>
        RenrarioCancelled
        <Display(Name:="Nothing to Dispense")>
        NothingToDispense
    End Enum


    <JsonConverter(GetType(Newtonsoft.Json.Converters.StringEnumConverter))>
    Property SendTrigger As SendTriggers
    <ComponentModel.DataAnnotations.Schema.NotMapped>
    Public ReadOnly Property RecordCollected As Boolean
        Get
            ' Only the Collection trigger counts, so RenrarioCollected gives False.
            Return SendTrigger = SendTriggers.Collection
        End Get
    End Property
    ' Navigation Properties
    Public Overridable Property PrescriptionType As PrescriptionType
    Public Overridable Property Note As Note

End Class
