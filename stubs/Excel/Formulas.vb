' Stand-in for Microsoft Excel: formula evaluation. (placeholder)
Namespace Microsoft.Office.Interop.Excel
    Friend Module Formulas
        Function EvaluateCell(ws As Worksheet, row As Integer, col As Integer, formula As String) As Object
            Throw New NotImplementedException()
        End Function
    End Module
End Namespace
