' Fills the active Excel sheet with test formulas through Globals.Application: row 2 holds sums of
' constants, rows 3 and 4 total them, and rows 5 and 6 are written from arrays.
Imports ExcelDna.Integration
Imports ExcelDna.Integration.CustomUI
Imports Microsoft.Office.Core
Imports System.Windows.Forms
Imports System.IO.Path
Imports Microsoft.Office.Interop


Partial Module solrazoLATool


    Public Sub tempsub2()
        Dim fsep As String
        fsep = ";"
        MsgBox("=sum(1" & fsep & "2" & fsep & "3)")
        ' Without a leading equals sign, A1 receives plain text rather than a formula.
        Globals.Application.ActiveSheet.range("A1") = "sum(1" & fsep & "2" & fsep & "3)"
        Globals.Application.ActiveSheet.range("A2").formula = "=1+1"
        Globals.Application.ActiveSheet.range("B2").formula = "=1+2"
        Globals.Application.ActiveSheet.range("C2").formula = "=1+3"
        Globals.Application.ActiveSheet.range("A3").formula = "=SUM(A2:C2)"
        Globals.Application.ActiveSheet.range("A4").formula = "=SUM(A2,B2,C2)"
        Dim varray(,)
        ' Reading a one-row range returns its computed values, 2, 3 and 4, so row 5 gets
        ' constants.
        varray = Globals.Application.ActiveSheet.range("A2:C2").value
            Globals.Application.ActiveSheet.range("A5:C5").formula = varray

        ' Bounds of one row by three columns match the shape of the target range A6:C6.
        Dim myarray(0 To 0, 0 To 2)
        myarray(0, 0) = 11
        myarray(0, 1) = 11
        myarray(0, 2) = 11

        Globals.Application.ActiveSheet.range("A6:C6").formula = myarray

    End Sub


End Module
