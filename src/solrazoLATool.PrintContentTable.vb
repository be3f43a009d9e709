Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Module solrazoLATool

    Private Sub step_1_4_3_printContentTable4Graph()

        Dim startTime As DateTime
        Dim endTime As DateTime
        Dim deltaTime As TimeSpan

        startTime = Date.Now

        Dim topTen(9, 0) As Object
        Dim topTenTitle(9, 0) As Object
        Dim topTenViews(9, 1) As Object

        Globals.Application.Worksheets("Data_accTable").Select()
        Dim lastColAcc As Integer
        ' CountA counts the non-empty header cells, so this is the last column only when row 1 has
        ' no gaps.
        lastColAcc = Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.Rows(1))
        Dim accTable_period_user As Object(,)
        accTable_period_user = Globals.Application.ActiveSheet.Range("AB1:" & ColumnLetter(lastColAcc) & "1").value

        Dim start_row As Integer = 5
        Dim user As Integer = 3
        Globals.Application.Worksheets("Data_contentTable").Select()
        Globals.Application.ActiveSheet.Range("A1").Select()
        ' The count includes the header in A1, so the data sits in rows 2 to lastRow, giving
        ' lastRow - 1 rows.
        Dim lastRow As Integer = Globals.Application.WorksheetFunction.CountA(Globals.Application.ActiveSheet.Range("A:A"))
        Dim contentTable_contentId As Object(,)
        Dim contentTable_views As Object(,)
        contentTable_contentId = rangeValueArray(Globals.Application.ActiveSheet.Range("C2:C" & lastRow))
        contentTable_views = rangeValueArray(Globals.Application.ActiveSheet.Range("A2:A" & lastRow))

        For i = 1 To lastRow - 1
            ' A content row whose code matches no header gets no count.
            contentTable_views(i, 1) = ""
            For j = 1 To UBound(accTable_period_user, 2)
                ' When several headers match the same code, the last match overwrites the earlier
                ' formulas.
                If accTable_period_user(1, j) = contentTable_contentId(i, 1) Then
                    ' The log column is offset by 17, so the first header (at AB) maps to column
                    ' number 18 and j = 3 maps to 20.
                    Dim logCol As String = ColumnLetter(17 + j)
                    ' The sum covers start_row through start_row + numUser_UT, so with numUser_UT
                    ' = 20 and column R it sums R5:R25.
                    contentTable_views(i, 1) = "=SUM(Stud_Usage!" & logCol & start_row & ":" & logCol & (start_row + numUser_UT) & ")" 'compute number of views per row
                End If
            Next
        Next

        ' The array was read from column A only to get a correctly sized container, and it is
        ' written to E.
        Globals.Application.ActiveSheet.Range("E2:E" & lastRow) = contentTable_views

        ' GET TOP TEN ITEMS
        Globals.Application.Worksheets("Data_contentTable").Select()
        Globals.Application.ActiveSheet.Range("H1").Value = "Top 10 items"
        Globals.Application.ActiveSheet.Range("I1").Value = "No. of views"

        For i = 1 To 10
            ' For rank i, the cell G(i+1) takes the i-th largest count from E. The COUNTIF over
            ' G1:Gi skips codes already listed above it, so tied counts still yield distinct
            ' codes.
            topTen(i - 1, 0) = "=INDEX($C$2:$C$" & lastRow & ",MATCH(1,INDEX(($E$2:$E$" & lastRow & "=LARGE($E$2:$E$" & lastRow & ",ROWS(G$1:G" & i & ")))*(COUNTIF(G$1:G" & i & ",$C$2:$C$" & lastRow & ")=0),),0))" 'OK
            ' The title comes from column D and the count from column E, both keyed by the code
            ' placed in G.
            topTenTitle(i - 1, 0) = "=VLOOKUP(G" & i + 1 & ",C:D,2,FALSE)" 'OK
            topTenViews(i - 1, 0) = "=VLOOKUP(G" & i + 1 & ",C:E,3,FALSE)" 'OK
        Next
        Globals.Application.ActiveSheet.Range("G2:G11") = topTen
        Globals.Application.ActiveSheet.Range("H2:H11") = topTenTitle
        Globals.Application.ActiveSheet.Range("I2:I11") = topTenViews

        Dim id As Object(,)
        id = Globals.Application.ActiveSheet.Range("H2:H11").value
        Globals.Application.Worksheets("Overview").Select()
        Globals.Application.ActiveSheet.Range("A24").select() ' usefull to let detect correctly the border
        ' The chart fills the box from the top-left of A24 to the top-left of D44, inset by 2
        ' points on each side.
        Dim x1 As Integer = Globals.Application.Selection.Left
        Dim y1 As Integer = Globals.Application.Selection.Top
        Globals.Application.ActiveSheet.Range("D44").select()
        Dim x2 As Integer = Globals.Application.Selection.Left
        Dim y2 As Integer = Globals.Application.Selection.Top

        Globals.Application.ActiveSheet.Shapes.AddChart(XlChartType.xlBarClustered, x1 + 2, y1 + 2, x2 - x1 - 4, y2 - y1 - 4).select()
        Globals.Application.ActiveChart.SetSourceData(Source:=Globals.Application.Worksheets("Data_contentTable").Range("H1:I11"), PlotBy:=XlRowCol.xlColumns) ' the order inside the range determine the y axis value
        With Globals.Application.ActiveChart
            ' This name is used below to hide the chart's fill and border.
            .Parent.Name = "folderAssess"
            .Legend.Delete()
        End With

        Dim ax As Microsoft.Office.Interop.Excel.Axis

        ax = Globals.Application.ActiveChart.Axes(XlAxisType.xlValue, XlAxisGroup.xlPrimary)
        ax.HasTitle = True

        ax.AxisTitle.Text = "Number of clicks"

        ' Index 3 picks the new chart only when two charts already exist on Overview.
        Globals.Application.ActiveSheet.ChartObjects(3).select()
        Globals.Application.ActiveChart.ChartTitle.Delete()
        ' Bar charts plot the first category at the bottom, so reversing the order puts rank 1 at
        ' the top.
        Globals.Application.ActiveChart.Axes(XlAxisType.xlCategory).ReversePlotOrder = True

        ' bloc needed to remove background shapes from the charts
        Globals.Application.ActiveSheet.Shapes("folderAssess").Fill.Visible = False
        Globals.Application.ActiveSheet.Shapes("folderAssess").Line.Visible = False


        ' FINAL BLOC -----------------------------------------
        With Globals.Application.Worksheets("Data_info")
            ' The log goes in the row after the last non-empty cell, assuming column A has no
            ' gaps.
            Dim ws_lastRow As Integer = Globals.Application.WorksheetFunction.CountA(.range("A:A")) + 1

            endTime = Date.Now
            deltaTime = endTime - startTime

            .Range("A" & ws_lastRow & ":B" & ws_lastRow).value = {System.Reflection.MethodBase.GetCurrentMethod().Name, deltaTime.ToString("hh\:mm\:ss")} 'usefull to take trace of the last executed macro and time employ
        End With
    End Sub


End Module
