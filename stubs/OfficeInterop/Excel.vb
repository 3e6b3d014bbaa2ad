' Stand-in for Microsoft Excel (a host program reached through COM; its interop assembly is not
' on NuGet and Excel runs on Windows): only the members the browser calls. It keeps what it is given in memory; it writes no spreadsheet.
Imports System.Runtime.InteropServices

Namespace Excel
    <ProgId("Excel.Application")>
    Public Class Application
        Public Property Visible As Boolean
        Public Property UserControl As Boolean
        Public ReadOnly Property Workbooks As New Workbooks
        ''' <summary>
        ''' Unlike Excel, whose Application.Cells covers the active sheet's cells, this stub gives
        ''' an empty-address range tied to no sheet.
        ''' </summary>
        Public ReadOnly Property Cells As New Range("")
    End Class

    Public Class Workbooks
        Private ReadOnly MyWorkbooks As New List(Of Workbook)

        Public Function Add(Optional template As Object = Nothing) As Workbook
            Dim wb As New Workbook
            MyWorkbooks.Add(wb)
            Return wb
        End Function
    End Class

    Public Class Workbook
        Public ReadOnly Property Worksheets As New Sheets
    End Class

    Public Class Sheets
        Private ReadOnly MySheets As New List(Of Worksheet)

        Friend Sub New()
            MySheets.Add(New Worksheet(Me))
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return MySheets.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Object) As Object
            Get
                Return MySheets(CInt(index) - 1)
            End Get
        End Property

        Friend Sub Remove(sheet As Worksheet)
            MySheets.Remove(sheet)
        End Sub
    End Class

    Public Class Worksheet
        Private ReadOnly MyParent As Sheets
        Private ReadOnly MyRanges As New Dictionary(Of String, Range)

        Friend Sub New(parent As Sheets)
            MyParent = parent
        End Sub

        Public Sub Delete()
            MyParent.Remove(Me)
        End Sub

        Public ReadOnly Property Range(cell1 As Object, Optional cell2 As Object = Nothing) As Range
            Get
                Dim address As String = If(cell2 Is Nothing, CStr(cell1), cell1 & ":" & cell2)
                If Not MyRanges.ContainsKey(address) Then MyRanges(address) = New Range(address)
                Return MyRanges(address)
            End Get
        End Property
    End Class

    Public Class Range
        Public Property Value As Object
        Public ReadOnly Property Address As String

        Friend Sub New(address As String)
            Me.Address = address
        End Sub

        ''' <summary>
        ''' A single cell, addressed as Excel does: row 3 of column 28 is $AB$3.
        ''' </summary>
        Default Public ReadOnly Property Item(row As Object, column As Object) As Range
            Get
                Dim letters As String = ""
                Dim c As Integer = CInt(column)
                Do While c > 0
                    letters = Chr(Asc("A") + (c - 1) Mod 26) & letters
                    c = (c - 1) \ 26
                Loop
                ' Each call gives a new detached Range, so a Value set here is lost; in Excel the
                ' cell itself changes.
                Return New Range("$" & letters & "$" & CInt(row))
            End Get
        End Property
    End Class
End Namespace
