' Models a bag with descriptive text, a disposable flag and Overridable ward and prescription type
' collections, and derives two unstored display strings from those collections.
Imports System.ComponentModel.DataAnnotations
Imports System.ComponentModel.DataAnnotations.Schema

Public Class Bag
    Public Property BagID As Integer
    <Required>
    <MaxLength(100, ErrorMessage:="The field Description can be a maximum of 100 characters long.")>
    Public Property Description As String = ""
    <Display(Name:="BagTypeDescription", ResourceType:=GetType(My.Resources.DisplayResources))>
    <MaxLength(100, ErrorMessage:="The field TypeDescription can be a maximum of 100 characters long.")>
    Public Property TypeDescription As String = ""
    Public Property Disposable As Boolean = False
    <NotMapped>
    Public ReadOnly Property WardList As String
        Get
            ' Wards sorted by description are joined with commas, so wards B and A give "A, B"; a
            ' null collection or any exception leaves an empty string.
            Dim wardnames As String = ""
            Try
                If Not Wards Is Nothing Then
                    wardnames = String.Join(", ", Wards.OrderBy(Function(w) w.Description).Select(Function(w) w.Description))
                End If
            Catch ex As Exception
                wardnames = ""
            End Try
            ' Longer text keeps its first 100 characters and gains "...", so the result is at most
            ' 103 characters.
            If Len(wardnames) > 100 Then
                wardnames = Left(wardnames, 100) & "..."
            End If
            Return wardnames
        End Get
    End Property
    <NotMapped>
    Public ReadOnly Property TypesList As String
        Get
            Dim typeNames As String = ""
            Try
                ' Unlike WardList, a null collection reads "Any"; an empty one joins to an empty
                ' string, which the later check also turns into "Any".
                If Not PrescriptionTypes Is Nothing Then
                    typeNames = String.Join(", ", PrescriptionTypes.OrderBy(Function(t) t.Description).Select(Function(t) t.Description))
                Else
                    typeNames = "Any"
                End If
            Catch ex As Exception
                typeNames = ""
            End Try
            If Len(typeNames) > 100 Then
                typeNames = Left(typeNames, 100) & "..."
            End If
            ' This also covers the exception case, so the property never returns an empty string.
            If typeNames = "" Then
                typeNames = "Any"
            End If
            Return typeNames
        End Get
    End Property
    Public Overridable Property Wards As List(Of Ward)
    Public Overridable Property PrescriptionTypes As List(Of PrescriptionType)
End Class
