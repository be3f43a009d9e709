' Stand-in for Microsoft Excel: the workbook and its sheets collection. Structure protection blocks
' adding, deleting, renaming and hiding sheets, as in Excel (passwords are not compared). SaveAs
' writes a real .xlsx through ClosedXML: values (formulas as their values) and number formats.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ClosedXML.Excel

Namespace Microsoft.Office.Interop.Excel

    Partial Public Class Workbook
        Friend ReadOnly App As Application
        Private ReadOnly _sheets As Sheets
        Private _name As String
        Private _fullName As String
        ''' <summary>Numbers of the "SheetN" names given so far.</summary>
        Friend SheetsCreated As Integer
        Friend ActiveSheetObject As Worksheet
        Private _protectStructure As Boolean
        Private _protectWindows As Boolean

        Friend Sub New(app As Application, name As String)
            Me.App = app
            _name = name
            _sheets = New Sheets(Me)
            SheetsCreated = 1
            Dim ws As New Worksheet(Me, "Sheet1")
            SheetList.Add(ws)
            ActiveSheetObject = ws
        End Sub

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return _sheets
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return _sheets
            End Get
        End Property

        ''' <summary>Protects the structure (sheets can't be added, deleted, renamed or hidden) and/or windows.</summary>
        Public Sub Protect(Optional Password As Object = Nothing, Optional [Structure] As Object = Nothing, Optional Windows As Object = Nothing)
            If [Structure] IsNot Nothing Then _protectStructure = CBool([Structure])
            If Windows IsNot Nothing Then _protectWindows = CBool(Windows)
        End Sub

        Public Sub Unprotect(Optional Password As Object = Nothing)
            _protectStructure = False
            _protectWindows = False
        End Sub

        ''' <summary>Raises Excel's error for a structure change while the structure is protected.</summary>
        Friend Sub CheckStructure(failure As String)
            If _protectStructure Then Throw Application.Failure(failure)
        End Sub

        Friend Sub Activate(ws As Worksheet)
            ActiveSheetObject = ws
            App.ActivateBook(Me)
        End Sub

        ''' <summary>Writes the workbook as an .xlsx (FileFormat 51): values, number formats, merges, sizes, hidden sheets.</summary>
        Public Sub SaveAs(Optional Filename As Object = Nothing, Optional FileFormat As Object = Nothing, Optional Password As Object = Nothing,
                          Optional WriteResPassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing,
                          Optional CreateBackup As Object = Nothing)
            Dim path As String = CStr(Filename)
            If IO.Path.DirectorySeparatorChar <> "\"c Then path = path.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If FileFormat IsNot Nothing AndAlso CInt(FileFormat) <> XlFileFormat.xlOpenXMLWorkbook Then
                Throw Application.Failure("The stand-in writes only the .xlsx file format (51).")
            End If
            Using xl As New XLWorkbook()
                For Each ws In SheetList
                    ws.WriteTo(xl.Worksheets.Add(ws.Name))
                Next
                If ActiveSheetObject IsNot Nothing Then
                    Dim active As IXLWorksheet = xl.Worksheet(ActiveSheetObject.Name)
                    If active.Visibility = XLWorksheetVisibility.Visible Then active.SetTabActive()
                End If
                xl.SaveAs(path)
            End Using
            _fullName = path
            _name = IO.Path.GetFileName(path)
        End Sub

        ''' <summary>Closes the workbook; the workbook active before it becomes active again.</summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing, Optional Filename As Object = Nothing, Optional RouteWorkbook As Object = Nothing)
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then
                If Filename IsNot Nothing Then
                    SaveAs(Filename)
                ElseIf _fullName IsNot Nothing Then
                    SaveAs(_fullName)
                End If
            End If
            App.RemoveBook(Me)
        End Sub
    End Class

    ''' <summary>The sheets of a workbook, in tab order (Worksheets and Sheets are the same here).</summary>
    Public Class Sheets
        Implements IEnumerable

        Private ReadOnly book As Workbook

        Friend Sub New(book As Workbook)
            Me.book = book
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return book.SheetList.Count
            End Get
        End Property

        ''' <summary>The sheet at the 1-based position, or of that name.</summary>
        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                If TypeOf Index Is String Then
                    Dim ws As Worksheet = book.SheetByName(CStr(Index))
                    If ws Is Nothing Then Throw New COMException("Subscript out of range", &H8002000B)
                    Return ws
                End If
                Dim i As Integer = CInt(Index)
                If i < 1 OrElse i > book.SheetList.Count Then Throw New COMException("Subscript out of range", &H8002000B)
                Return book.SheetList(i - 1)
            End Get
        End Property

        ''' <summary>
        ''' Adds a sheet "SheetN" before or after the given sheet (before the active sheet when neither
        ''' is given), makes it active and returns it.
        ''' </summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing,
                            Optional Count As Object = Nothing, Optional Type As Object = Nothing) As Object
            book.CheckStructure("Add method of Sheets class failed")
            Dim n As Integer = If(Count Is Nothing, 1, CInt(Count))
            Dim position As Integer
            If After IsNot Nothing Then
                position = IndexOf(After) + 1
            ElseIf Before IsNot Nothing Then
                position = IndexOf(Before)
            Else
                position = Math.Max(0, book.SheetList.IndexOf(book.ActiveSheetObject))
            End If
            Dim added As Worksheet = Nothing
            For k As Integer = 1 To n
                Dim name As String
                Do
                    book.SheetsCreated += 1
                    name = "Sheet" & book.SheetsCreated
                Loop While book.SheetByName(name) IsNot Nothing
                added = New Worksheet(book, name)
                book.SheetList.Insert(position, added)
            Next
            Touch()
            book.Activate(added)
            Return added
        End Function

        Private Function IndexOf(sheet As Object) As Integer
            Dim i As Integer = book.SheetList.IndexOf(TryCast(sheet, Worksheet))
            If i < 0 Then Throw Application.Failure("Add method of Sheets class failed")
            Return i
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return book.SheetList.ToList().GetEnumerator()
        End Function
    End Class

End Namespace
