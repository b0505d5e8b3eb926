' STAND-IN: this file replaces the commercial workbook library SpreadsheetGear, which no package
' registry serves. It holds only the members that the export calls and hands the writing of the
' .xls (Excel 97-2003) file to NPOI.
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel

Namespace SpreadsheetGear

    ''' <summary>
    ''' This enum holds only Excel8; SaveAs below ignores the value it is given and always writes
    ''' the .xls format through NPOI.
    ''' </summary>
    Public Enum FileFormat
        Excel8
    End Enum

    ''' <summary>
    ''' Value can only be set in this stub; SpreadsheetGear's IRange.Value can also be read back.
    ''' </summary>
    Public Interface IRange
        WriteOnly Property Value As Object
    End Interface

    Public Interface IWorksheet
        Property Name As String
        ReadOnly Property Cells(ByVal row As Integer, ByVal column As Integer) As IRange
        Sub SaveAs(ByVal filename As String, ByVal fileFormat As FileFormat)
    End Interface

    Public Interface IWorksheets
        ReadOnly Property Count As Integer
        Default ReadOnly Property Item(ByVal index As Integer) As IWorksheet
        Function Add() As IWorksheet
    End Interface

    Public Interface IWorkbook
        ReadOnly Property Worksheets As IWorksheets
    End Interface

    Public NotInheritable Class Factory
        ''' <summary>A new workbook holding one empty sheet.</summary>
        Public Shared Function GetWorkbook() As IWorkbook
            Dim Workbook As New Workbook
            Workbook.Worksheets.Add()
            Return Workbook
        End Function
    End Class

    Friend Class Workbook
        Implements IWorkbook, IWorksheets

        Friend ReadOnly Libro As New HSSFWorkbook
        Private ReadOnly StileData As ICellStyle

        Public Sub New()
            StileData = Libro.CreateCellStyle()
            StileData.DataFormat = Libro.CreateDataFormat().GetFormat("yyyy-mm-dd")
        End Sub

        Public ReadOnly Property Worksheets As IWorksheets Implements IWorkbook.Worksheets
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements IWorksheets.Count
            Get
                Return Libro.NumberOfSheets
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As IWorksheet Implements IWorksheets.Item
            Get
                Return New Worksheet(Me, Libro.GetSheetAt(index))
            End Get
        End Property

        Public Function Add() As IWorksheet Implements IWorksheets.Add
            Return New Worksheet(Me, Libro.CreateSheet("Sheet" & (Count + 1)))
        End Function

        Friend Sub Scrivi(ByVal cella As ICell, ByVal valore As Object)
            If valore Is Nothing Then
                cella.SetBlank()
            ElseIf TypeOf valore Is Date Then
                cella.SetCellValue(CDate(valore))
                cella.CellStyle = StileData
            ElseIf TypeOf valore Is Boolean Then
                cella.SetCellValue(CBool(valore))
            ElseIf TypeOf valore Is String Then
                cella.SetCellValue(CStr(valore))
            Else
                cella.SetCellValue(CDbl(valore))
            End If
        End Sub
    End Class

    Friend Class Worksheet
        Implements IWorksheet

        Private ReadOnly Libro As Workbook
        Private ReadOnly Foglio As ISheet

        Friend Sub New(ByVal libro As Workbook, ByVal foglio As ISheet)
            Me.Libro = libro
            Me.Foglio = foglio
        End Sub

        Public Property Name As String Implements IWorksheet.Name
            Get
                Return Foglio.SheetName
            End Get
            Set(ByVal value As String)
                Libro.Libro.SetSheetName(Libro.Libro.GetSheetIndex(Foglio), value)
            End Set
        End Property

        Public ReadOnly Property Cells(ByVal row As Integer, ByVal column As Integer) As IRange Implements IWorksheet.Cells
            Get
                Dim Riga As IRow = If(Foglio.GetRow(row), Foglio.CreateRow(row))
                Return New Range(Libro, If(Riga.GetCell(column), Riga.CreateCell(column)))
            End Get
        End Property

        ''' <summary>Writes the whole workbook that holds this sheet.</summary>
        Public Sub SaveAs(ByVal filename As String, ByVal fileFormat As FileFormat) Implements IWorksheet.SaveAs
            ' FileMode.Create replaces a file already at that path.
            Using Flusso As New IO.FileStream(filename, IO.FileMode.Create)
                Libro.Libro.Write(Flusso)
            End Using
        End Sub
    End Class

    Friend Class Range
        Implements IRange

        Private ReadOnly Libro As Workbook
        Private ReadOnly Cella As ICell

        Friend Sub New(ByVal libro As Workbook, ByVal cella As ICell)
            Me.Libro = libro
            Me.Cella = cella
        End Sub

        Public WriteOnly Property Value As Object Implements IRange.Value
            Set(ByVal value As Object)
                Libro.Scrivi(Cella, value)
            End Set
        End Property
    End Class

End Namespace
