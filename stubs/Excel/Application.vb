' Stand-in for Microsoft Excel: the Application, one per process, as Excel-DNA hands it to the
' add-in. It starts with no workbook open; the active workbook, sheet, selection and active cell
' are kept here. File dialogs are WinForms dialogs; Run calls a public Shared method by name.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

Namespace Microsoft.Office.Interop.Excel

    Partial Public Class Application
        ''' <summary>Open workbooks, the most recently activated last.</summary>
        Friend ReadOnly ActivationOrder As New List(Of Workbook)
        Private ReadOnly _workbooks As Workbooks
        Private ReadOnly _worksheetFunction As WorksheetFunction

        Private Sub New()
            _workbooks = New Workbooks(Me)
            _worksheetFunction = New WorksheetFunction()
            ScreenUpdating = True
            DisplayAlerts = True
            UseSystemSeparators = True
        End Sub

        ''' <summary>The error Excel raises through COM (HRESULT 0x800A03EC) with its message.</summary>
        Friend Shared Function Failure(message As String) As COMException
            Return New COMException(message, &H800A03EC)
        End Function

        Public Property ScreenUpdating As Boolean
        Public Property DisplayAlerts As Boolean
        Public Property UseSystemSeparators As Boolean

        ''' <summary>
        ''' Preset answer of GetOpenFilename (for the host or a test): Nothing shows the dialog; a String
        ''' (a path) or False is returned instead of showing it, until changed.
        ''' </summary>
        Public Property OpenFilenameAnswer As Object
        ''' <summary>Preset answer of GetSaveAsFilename, as OpenFilenameAnswer.</summary>
        Public Property SaveAsFilenameAnswer As Object

        Public ReadOnly Property Workbooks As Workbooks
            Get
                Return _workbooks
            End Get
        End Property

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                If ActivationOrder.Count = 0 Then Return Nothing
                Return ActivationOrder(ActivationOrder.Count - 1)
            End Get
        End Property

        Private Function RequireBook() As Workbook
            Dim wb As Workbook = ActiveWorkbook
            If wb Is Nothing Then Throw Failure("Exception from HRESULT: 0x800A03EC")
            Return wb
        End Function

        ''' <summary>Makes the book the active one (its active sheet and selection with it).</summary>
        Friend Sub ActivateBook(wb As Workbook)
            ActivationOrder.Remove(wb)
            ActivationOrder.Add(wb)
            SelectionObject = wb.ActiveSheetObject?.SelectedRange
        End Sub

        ''' <summary>Takes a closed book out; the book active before it becomes active again.</summary>
        Friend Sub RemoveBook(wb As Workbook)
            ActivationOrder.Remove(wb)
            _workbooks.List.Remove(wb)
            Dim active As Workbook = ActiveWorkbook
            SelectionObject = If(active Is Nothing, Nothing, active.ActiveSheetObject?.SelectedRange)
        End Sub

        Public ReadOnly Property ActiveSheet As Object
            Get
                Dim wb As Workbook = ActiveWorkbook
                If wb Is Nothing Then Return Nothing
                Return wb.ActiveSheetObject
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return RequireBook().Worksheets
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return RequireBook().Sheets
            End Get
        End Property

        ''' <summary>The selected Range of the active sheet, or a chart Point after Point.Select.</summary>
        Public ReadOnly Property Selection As Object
            Get
                If ActiveWorkbook Is Nothing Then Return Nothing
                Return SelectionObject
            End Get
        End Property

        ''' <summary>The top-left cell of the active sheet's selected range.</summary>
        Public ReadOnly Property ActiveCell As Range
            Get
                Dim ws As Worksheet = TryCast(ActiveSheet, Worksheet)
                If ws Is Nothing Then Return Nothing
                Dim sel As Range = TryCast(SelectionObject, Range)
                If sel Is Nothing OrElse sel.Sheet IsNot ws Then sel = ws.SelectedRange
                Dim a As Area = sel.Areas(0)
                Return New Range(ws, New List(Of Area) From {New Area(a.Row1, a.Col1, a.Row1, a.Col1)})
            End Get
        End Property

        Private Function RequireSheet() As Worksheet
            Dim ws As Worksheet = TryCast(ActiveSheet, Worksheet)
            If ws Is Nothing Then Throw Failure("Exception from HRESULT: 0x800A03EC")
            Return ws
        End Function

        ''' <summary>A range of the active sheet, or of the sheet named in the text ("Sheet1!A1:B2").</summary>
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim ws As Worksheet = RequireSheet()
                Dim s As String = TryCast(Cell1, String)
                If Cell2 Is Nothing AndAlso s IsNot Nothing AndAlso s.Contains("!") Then
                    Dim bang As Integer = s.LastIndexOf("!"c)
                    Dim sheetName As String = s.Substring(0, bang).Trim().Trim("'"c)
                    ws = ws.Book.SheetByName(sheetName)
                    If ws Is Nothing Then Throw Failure("Method 'Range' of object '_Global' failed")
                    Return ws.GetRange(s.Substring(bang + 1), Nothing)
                End If
                Return ws.GetRange(Cell1, Cell2)
            End Get
        End Property

        ''' <summary>All cells of the active sheet; Cells(row, column) is one of them.</summary>
        Public ReadOnly Property Cells As Range
            Get
                Return RequireSheet().Cells
            End Get
        End Property

        Public ReadOnly Property WorksheetFunction As WorksheetFunction
            Get
                Return _worksheetFunction
            End Get
        End Property

        ''' <summary>
        ''' Asks for a file to open: the chosen path with backslashes, as Excel on Windows gives it, or
        ''' False on cancel. FileFilter is Excel's "Description (*.ext), *.ext[, …]" text.
        ''' </summary>
        Public Function GetOpenFilename(Optional FileFilter As Object = Nothing) As Object
            If OpenFilenameAnswer IsNot Nothing Then Return Answer(OpenFilenameAnswer)
            Using dlg As New OpenFileDialog()
                dlg.Filter = DialogFilter(FileFilter)
                dlg.CheckFileExists = True
                If dlg.ShowDialog() <> DialogResult.OK Then Return False
                Return WindowsPath(dlg.FileName)
            End Using
        End Function

        ''' <summary>Asks for a file name to save under: the path with backslashes, or False on cancel.</summary>
        Public Function GetSaveAsFilename(Optional InitialFileName As Object = Nothing, Optional FileFilter As Object = Nothing,
                                          Optional Title As Object = Nothing) As Object
            If SaveAsFilenameAnswer IsNot Nothing Then Return Answer(SaveAsFilenameAnswer)
            Using dlg As New SaveFileDialog()
                dlg.Filter = DialogFilter(FileFilter)
                If Title IsNot Nothing Then dlg.Title = CStr(Title)
                If InitialFileName IsNot Nothing Then dlg.FileName = CStr(InitialFileName).Replace("\"c, "/"c)
                dlg.OverwritePrompt = False ' Excel's dialog leaves that to SaveAs
                If dlg.ShowDialog() <> DialogResult.OK Then Return False
                Return WindowsPath(dlg.FileName)
            End Using
        End Function

        Private Shared Function Answer(preset As Object) As Object
            If TypeOf preset Is String Then Return WindowsPath(CStr(preset))
            Return preset
        End Function

        Private Shared Function WindowsPath(path As String) As String
            Return path.Replace("/"c, "\"c)
        End Function

        ''' <summary>Excel's filter text "Zip Files (*.zip), *.zip" as a WinForms filter "Zip Files (*.zip)|*.zip".</summary>
        Private Shared Function DialogFilter(fileFilter As Object) As String
            Dim text As String = If(fileFilter Is Nothing, "All Files (*.*),*.*", CStr(fileFilter))
            Dim parts As String() = text.Split(","c)
            Dim pairs As New List(Of String)
            For i As Integer = 0 To parts.Length - 2 Step 2
                pairs.Add(parts(i).Trim() & "|" & parts(i + 1).Trim())
            Next
            If pairs.Count = 0 Then Return "All Files (*.*)|*.*"
            Return String.Join("|", pairs)
        End Function

        ''' <summary>
        ''' Runs the macro: a public Shared method of that name (optionally "Module.Name", after an
        ''' optional "Book!") from the loaded assemblies, with the argument given.
        ''' </summary>
        Public Function Run(Macro As Object, Optional Arg1 As Object = Nothing) As Object
            Dim name As String = CStr(Macro)
            Dim methodName As String = name
            Dim bang As Integer = methodName.LastIndexOf("!"c)
            If bang >= 0 Then methodName = methodName.Substring(bang + 1)
            Dim typeName As String = Nothing
            Dim dot As Integer = methodName.LastIndexOf("."c)
            If dot >= 0 Then
                typeName = methodName.Substring(0, dot)
                methodName = methodName.Substring(dot + 1)
            End If
            Dim args As Object() = If(Arg1 Is Nothing, New Object() {}, New Object() {Arg1})
            For Each asm In AppDomain.CurrentDomain.GetAssemblies()
                If asm.IsDynamic Then Continue For
                Dim types As Type()
                Try
                    types = asm.GetTypes()
                Catch ex As ReflectionTypeLoadException
                    types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
                End Try
                For Each t In types
                    If Not t.IsPublic Then Continue For
                    If typeName IsNot Nothing AndAlso Not String.Equals(t.Name, typeName, StringComparison.OrdinalIgnoreCase) AndAlso
                       Not String.Equals(t.FullName, typeName, StringComparison.OrdinalIgnoreCase) Then Continue For
                    For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                        If Not String.Equals(m.Name, methodName, StringComparison.OrdinalIgnoreCase) Then Continue For
                        If m.IsGenericMethodDefinition OrElse m.GetParameters().Length <> args.Length Then Continue For
                        Try
                            Return m.Invoke(Nothing, args)
                        Catch ex As TargetInvocationException
                            System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
                        End Try
                    Next
                Next
            Next
            Throw Failure("Cannot run the macro '" & name & "'. The macro may not be available in this workbook or all macros may be disabled.")
        End Function
    End Class

    ''' <summary>The open workbooks.</summary>
    Public Class Workbooks
        Implements IEnumerable

        Private ReadOnly app As Application
        Friend ReadOnly List As New List(Of Workbook)
        Private created As Integer

        Friend Sub New(app As Application)
            Me.app = app
        End Sub

        ''' <summary>A new workbook "BookN" with one sheet "Sheet1", made the active one.</summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            created += 1
            Dim wb As New Workbook(app, "Book" & created)
            List.Add(wb)
            app.ActivateBook(wb)
            Return wb
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.ToList().GetEnumerator()
        End Function
    End Class

End Namespace
