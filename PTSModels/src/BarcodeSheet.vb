' Describes printable barcode sheets as a three-level tree: a sheet owns pages, and each page owns
' positioned elements. Pages and elements store their parent's ID alongside an Overridable
' navigation property to that parent.
Imports System.ComponentModel.DataAnnotations

Public Class BarcodeSheet
    Public Property BarcodeSheetID As Integer
    Public Property Description As String = ""
    Public Overridable Property Pages As List(Of BarcodePage)
End Class
Public Class BarcodePage
    Public Property BarcodePageID As Integer
    Public Property BarcodeSheetID As Integer
    Public Overridable Property BarcodeSheet As BarcodeSheet
    Public Overridable Property PageElements As List(Of BarcodePageElement)
End Class
Public Class BarcodePageElement
    Public Property BarcodePageElementID As Integer
    Public Property BarcodePageID As Integer
    Public Property BarcodeContent As String = ""
    Public Property BarcodePageElementType As BarcodePageElementTypes
    Public Property BarcodeLabel As String = ""
    ''' <summary>
    ''' Without explicit values, a new element sits at the origin, 100 by 100, with a border of 1
    ''' and stacking order 1.
    ''' </summary>
    Public Property ZIndex As Integer = 1
    Public Property X As Integer = 0
    Public Property Y As Integer = 0
    Public Property Width As Integer = 100
    Public Property Height As Integer = 100
    Public Property Border As Integer = 1
    <MaxLength(15)>
    Public Property TextAlign As String = "text-center"
    Public Overridable Property BarcodePage As BarcodePage
End Class
