' Stand-in for Microsoft Excel, the host program of the add-in: neither Excel nor its interop
' assembly can be had here. This file holds the cell model that the stand-in's parts share:
' cells, error values, the per-sheet cell store and the one Application of the process.
Namespace Microsoft.Office.Interop.Excel

    ''' <summary>An Excel error value held by a cell or given by a formula.</summary>
    Friend NotInheritable Class ExcelError
        Public ReadOnly Text As String
        ''' <summary>What the interop gives when a cell holding this error is read through Value.</summary>
        Public ReadOnly Code As Integer

        Private Sub New(text As String, code As Integer)
            Me.Text = text
            Me.Code = code
        End Sub

        Public Shared ReadOnly NA As New ExcelError("#N/A", -2146826246)
        Public Shared ReadOnly Div0 As New ExcelError("#DIV/0!", -2146826281)
        Public Shared ReadOnly Value As New ExcelError("#VALUE!", -2146826273)
        Public Shared ReadOnly Num As New ExcelError("#NUM!", -2146826252)
        Public Shared ReadOnly Ref As New ExcelError("#REF!", -2146826265)
        Public Shared ReadOnly Name As New ExcelError("#NAME?", -2146826259)

        Public Overrides Function ToString() As String
            Return Text
        End Function
    End Class

    ''' <summary>One cell's content: a constant or a formula, and its number format.</summary>
    Friend Class Cell
        ''' <summary>A constant: Double, String, Boolean, Date or ExcelError.</summary>
        Public Value As Object
        ''' <summary>The formula text ("=…") when the cell holds a formula, else Nothing.</summary>
        Public Formula As String
        ''' <summary>True when entered through FormulaArray.</summary>
        Public IsArray As Boolean
        Public NumberFormat As String = "General"
        Public CachedValue As Object
        Public CachedGeneration As Long = -1
        Public Evaluating As Boolean

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Formula Is Nothing AndAlso Value Is Nothing
            End Get
        End Property
    End Class

    ''' <summary>One rectangle of cells, 1-based and inclusive.</summary>
    Friend Structure Area
        Public Row1 As Integer, Col1 As Integer, Row2 As Integer, Col2 As Integer

        Public Sub New(row1 As Integer, col1 As Integer, row2 As Integer, col2 As Integer)
            Me.Row1 = Math.Min(row1, row2) : Me.Row2 = Math.Max(row1, row2)
            Me.Col1 = Math.Min(col1, col2) : Me.Col2 = Math.Max(col1, col2)
        End Sub
    End Structure

    Friend Module CellModel
        Public Const MaxRows As Integer = 1048576
        Public Const MaxColumns As Integer = 16384
        ''' <summary>Raised by every write, so that formula values cached before it are read anew.</summary>
        Public Generation As Long

        Public Sub Touch()
            Generation += 1
        End Sub
    End Module

    Partial Public Class Worksheet
        Friend ReadOnly Book As Workbook
        Private ReadOnly store As New Dictionary(Of Long, Cell)
        Private usedRows As Integer, usedCols As Integer, usedDirty As Boolean

        Friend Sub New(book As Workbook, name As String)
            Me.Book = book
            _name = name
        End Sub

        Private Shared Function Key(row As Integer, col As Integer) As Long
            Return CLng(row) * (MaxColumns + 1) + col
        End Function

        ''' <summary>The cell at (row, col); with create False, Nothing where the cell was never written.</summary>
        Friend Function CellAt(row As Integer, col As Integer, create As Boolean) As Cell
            Dim c As Cell = Nothing
            If store.TryGetValue(Key(row, col), c) OrElse Not create Then Return c
            c = New Cell()
            store(Key(row, col)) = c
            If row > usedRows Then usedRows = row
            If col > usedCols Then usedCols = col
            Return c
        End Function

        Friend Sub RemoveCell(row As Integer, col As Integer)
            If store.Remove(Key(row, col)) Then usedDirty = True
            Touch()
        End Sub

        ''' <summary>Moves the cell at (row, col) to (toRow, toCol), replacing what stood there.</summary>
        Friend Sub MoveCell(row As Integer, col As Integer, toRow As Integer, toCol As Integer)
            Dim c As Cell = CellAt(row, col, False)
            store.Remove(Key(row, col))
            store.Remove(Key(toRow, toCol))
            If c IsNot Nothing Then
                store(Key(toRow, toCol)) = c
                If toRow > usedRows Then usedRows = toRow
                If toCol > usedCols Then usedCols = toCol
            End If
            usedDirty = True
            Touch()
        End Sub

        ''' <summary>All cells that were written, with their positions.</summary>
        Friend Iterator Function AllCells() As IEnumerable(Of KeyValuePair(Of Area, Cell))
            For Each kv In store.ToList()
                Dim r As Integer = CInt(kv.Key \ (MaxColumns + 1)), c As Integer = CInt(kv.Key Mod (MaxColumns + 1))
                Yield New KeyValuePair(Of Area, Cell)(New Area(r, c, r, c), kv.Value)
            Next
        End Function

        Private Sub CountUsed()
            If Not usedDirty Then Return
            usedRows = 0 : usedCols = 0
            For Each kv In store
                If kv.Value.IsEmpty Then Continue For
                Dim r As Integer = CInt(kv.Key \ (MaxColumns + 1)), c As Integer = CInt(kv.Key Mod (MaxColumns + 1))
                If r > usedRows Then usedRows = r
                If c > usedCols Then usedCols = c
            Next
            usedDirty = False
        End Sub

        ''' <summary>The last row that holds anything (0 on an empty sheet); whole columns end here.</summary>
        Friend ReadOnly Property MaxRow As Integer
            Get
                CountUsed()
                Return usedRows
            End Get
        End Property

        ''' <summary>The last column that holds anything (0 on an empty sheet).</summary>
        Friend ReadOnly Property MaxCol As Integer
            Get
                CountUsed()
                Return usedCols
            End Get
        End Property

        ''' <summary>
        ''' The cell's value as Excel shows it: Nothing when empty, else Double, String, Boolean, Date
        ''' or ExcelError; a formula is evaluated (once per generation of writes).
        ''' </summary>
        Friend Function CellValue(row As Integer, col As Integer) As Object
            Dim c As Cell = CellAt(row, col, False)
            If c Is Nothing Then Return Nothing
            If c.Formula Is Nothing Then Return c.Value
            If c.CachedGeneration = Generation Then Return c.CachedValue
            If c.Evaluating Then Return 0.0 ' a circular reference reads as 0, as Excel shows it
            c.Evaluating = True
            Dim v As Object
            Try
                v = Formulas.EvaluateCell(Me, row, col, c.Formula)
            Finally
                c.Evaluating = False
            End Try
            c.CachedValue = v
            c.CachedGeneration = Generation
            Return v
        End Function
    End Class

    Partial Public Class Workbook
        ''' <summary>The sheets in tab order.</summary>
        Friend ReadOnly SheetList As New List(Of Worksheet)

        ''' <summary>The sheet of that name, compared as Excel does (case-insensitive), else Nothing.</summary>
        Friend Function SheetByName(name As String) As Worksheet
            For Each ws In SheetList
                If String.Equals(ws.Name, name, StringComparison.OrdinalIgnoreCase) Then Return ws
            Next
            Return Nothing
        End Function
    End Class

    Partial Public Class Range
        Friend ReadOnly Sheet As Worksheet
        ''' <summary>The areas in the order given; one for a plain rectangle.</summary>
        Friend ReadOnly Areas As List(Of Area)

        Friend Sub New(sheet As Worksheet, areas As List(Of Area))
            Me.Sheet = sheet
            Me.Areas = areas
        End Sub
    End Class

    Partial Public Class Application
        ''' <summary>The one Application of the process, handed to the add-in by the Excel-DNA stand-in.</summary>
        Friend Shared ReadOnly Instance As New Application()
        ''' <summary>What Selection gives: the selected Range, or a chart Point after Point.Select.</summary>
        Friend SelectionObject As Object
    End Class

End Namespace
