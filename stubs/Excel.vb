' Stand-in for Microsoft Excel, which this machine lacks and which has no COM here: only the
' members that FormMandarAExcel calls. ClosedXML does the real work, so SaveAs writes a real .xlsx.
Imports ClosedXML.Excel

Public Enum XlLineStyle
    xlContinuous = 1
End Enum

Public Enum XlBorderWeight
    xlThin = 2
End Enum

Public Enum XlBordersIndex
    xlEdgeLeft = 7
    xlEdgeBottom = 9
    xlEdgeRight = 10
    xlInsideVertical = 11
    xlInsideHorizontal = 12
End Enum

Public Class Application
    Public ReadOnly Property Workbooks As New Workbooks

    ' The stand-in shows no alerts.
    Public Property DisplayAlerts As Boolean = True

    ' Nothing runs behind the stand-in, so quitting only closes the workbooks still open, unsaved.
    Public Sub Quit()
        For Each libro As Workbook In Workbooks.abiertos.ToArray()
            libro.Close()
        Next
    End Sub
End Class

Public Class Workbooks
    Friend ReadOnly abiertos As New List(Of Workbook)

    Public Function Add() As Workbook
        Dim libro As New Workbook(Me)
        abiertos.Add(libro)
        Return libro
    End Function
End Class

Public Class Workbook
    Private ReadOnly libros As Workbooks
    Private ReadOnly libro As New XLWorkbook()

    Friend Sub New(libros As Workbooks)
        Me.libros = libros
        libro.AddWorksheet("Hoja1")
    End Sub

    Public ReadOnly Property Sheets(index As Integer) As Worksheet
        Get
            Return New Worksheet(libro.Worksheet(index))
        End Get
    End Property

    Public Sub SaveAs(Filename As String)
        libro.SaveAs(Filename)
    End Sub

    Public Sub Close()
        libros.abiertos.Remove(Me)
        libro.Dispose()
    End Sub
End Class

Public Class Worksheet
    Private ReadOnly hoja As IXLWorksheet

    Friend Sub New(hoja As IXLWorksheet)
        Me.hoja = hoja
    End Sub

    Public Property Cells(row As Integer, column As Integer) As Object
        Get
            Return New Range(hoja.Range(row, column, row, column))
        End Get
        Set(valor As Object)
            CType(Cells(row, column), Range).Value = valor
        End Set
    End Property

    Public ReadOnly Property Range(cell1 As String, cell2 As String) As Range
        Get
            Return New Range(hoja.Range(cell1, cell2))
        End Get
    End Property

    Public ReadOnly Property Columns As Range
        Get
            Return New Range(hoja.Range(1, 1, XLHelper.MaxRowNumber, XLHelper.MaxColumnNumber))
        End Get
    End Property
End Class

Public Class Range
    Private ReadOnly rango As IXLRangeBase

    Friend Sub New(rango As IXLRangeBase)
        Me.rango = rango
    End Sub

    ' As in Excel, a cell formatted as text "@" keeps the value as text, and DBNull empties it.
    Public WriteOnly Property Value As Object
        Set(valor As Object)
            For Each celda As IXLCell In rango.Cells()
                If valor Is Nothing OrElse TypeOf valor Is DBNull Then
                    celda.Value = Blank.Value
                ElseIf celda.Style.NumberFormat.Format = "@" Then
                    celda.Value = Convert.ToString(valor)
                Else
                    celda.Value = XLCellValue.FromObject(valor)
                End If
            Next
        End Set
    End Property

    Public WriteOnly Property NumberFormat As String
        Set(formato As String)
            ' The form sets its column's format once per cell; setting it again would restyle
            ' every cell of the column each time.
            If rango.Style.NumberFormat.Format <> formato Then rango.Style.NumberFormat.Format = formato
        End Set
    End Property

    ' The format of a whole column goes on the column itself, not on each of its cells.
    Public ReadOnly Property EntireColumn As Range
        Get
            Return New Range(rango.Worksheet.Column(rango.RangeAddress.FirstAddress.ColumnNumber))
        End Get
    End Property

    Public ReadOnly Property Font As New Font(Me)

    Public ReadOnly Property Borders As New Borders(Me, 0)

    Friend ReadOnly Property Estilo As IXLStyle
        Get
            Return rango.Style
        End Get
    End Property

    Public Sub Merge()
        rango.Merge()
    End Sub

    ' Fits the used columns of the range to their contents.
    Public Sub AutoFit()
        Dim primera As Integer = rango.RangeAddress.FirstAddress.ColumnNumber
        Dim ultima As Integer = rango.RangeAddress.LastAddress.ColumnNumber
        For Each columna As IXLColumn In rango.Worksheet.ColumnsUsed()
            If columna.ColumnNumber() >= primera AndAlso columna.ColumnNumber() <= ultima Then columna.AdjustToContents()
        Next
    End Sub

    ' Applies a border style to one side of the range: 0 stands for every border of every cell.
    Friend Sub Bordear(indice As Integer, estiloBorde As XLBorderStyleValues)
        Dim hoja As IXLWorksheet = rango.Worksheet
        Dim f1 As Integer = rango.RangeAddress.FirstAddress.RowNumber, c1 As Integer = rango.RangeAddress.FirstAddress.ColumnNumber
        Dim f2 As Integer = rango.RangeAddress.LastAddress.RowNumber, c2 As Integer = rango.RangeAddress.LastAddress.ColumnNumber
        Select Case indice
            Case XlBordersIndex.xlEdgeLeft
                hoja.Range(f1, c1, f2, c1).Style.Border.LeftBorder = estiloBorde
            Case XlBordersIndex.xlEdgeRight
                hoja.Range(f1, c2, f2, c2).Style.Border.RightBorder = estiloBorde
            Case XlBordersIndex.xlEdgeBottom
                hoja.Range(f2, c1, f2, c2).Style.Border.BottomBorder = estiloBorde
            Case XlBordersIndex.xlInsideHorizontal
                If f2 > f1 Then hoja.Range(f1, c1, f2 - 1, c2).Style.Border.BottomBorder = estiloBorde
            Case XlBordersIndex.xlInsideVertical
                If c2 > c1 Then hoja.Range(f1, c1, f2, c2 - 1).Style.Border.RightBorder = estiloBorde
            Case Else
                rango.Style.Border.OutsideBorder = estiloBorde
                rango.Style.Border.InsideBorder = estiloBorde
        End Select
    End Sub
End Class

Public Class Font
    Private ReadOnly rango As Range

    Friend Sub New(rango As Range)
        Me.rango = rango
    End Sub

    Public WriteOnly Property Bold As Boolean
        Set(valor As Boolean)
            rango.Estilo.Font.Bold = valor
        End Set
    End Property

    Public WriteOnly Property Size As Double
        Set(valor As Double)
            rango.Estilo.Font.FontSize = valor
        End Set
    End Property
End Class

Public Class Border
    Protected ReadOnly rango As Range
    Private ReadOnly indice As Integer

    Friend Sub New(rango As Range, indice As Integer)
        Me.rango = rango
        Me.indice = indice
    End Sub

    Public WriteOnly Property LineStyle As XlLineStyle
        Set(valor As XlLineStyle)
            rango.Bordear(indice, If(valor = XlLineStyle.xlContinuous, XLBorderStyleValues.Thin, XLBorderStyleValues.None))
        End Set
    End Property

    ' Setting a weight also draws the line, as in Excel.
    Public WriteOnly Property Weight As XlBorderWeight
        Set(valor As XlBorderWeight)
            rango.Bordear(indice, If(valor = XlBorderWeight.xlThin, XLBorderStyleValues.Thin, XLBorderStyleValues.Medium))
        End Set
    End Property
End Class

' Borders of a range: set directly, they change every border; indexed, one side.
Public Class Borders
    Inherits Border

    Friend Sub New(rango As Range, indice As Integer)
        MyBase.New(rango, indice)
    End Sub

    Default Public ReadOnly Property Item(index As XlBordersIndex) As Border
        Get
            Return New Border(rango, index)
        End Get
    End Property
End Class
