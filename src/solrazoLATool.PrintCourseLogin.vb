Imports System.Drawing 'for the color.
Imports Microsoft.Office.Interop
Imports ExcelDna.Integration

Partial Module solrazoLATool

    Private Sub step_1_4_1_printCourseLogin()
        'this sub needs to be used on both export and analysis file.
        Dim t1, t2 As DateTime
        t1 = DateTime.Now

        Application.Worksheets("Data_Login").Select()
        Dim lastDateRow As Integer
        lastDateRow = Application.WorksheetFunction.CountA(Application.ActiveSheet.Range("I:I"))

        Application.Worksheets("Data_Login").Select()
        Application.ActiveSheet.Range("N2").Value = "Have logged in"
        Application.ActiveSheet.Range("N3").Value = "Never logged in"
        Dim loginArray = Application.ActiveSheet.Range("N2:N3").value

        ' O2 divides by Overview!F3, which is written below; Excel recalculates once F3 is filled.
        ' If F3 is zero, O2 and every percentage built from it show #DIV/0!.
        Application.ActiveSheet.Range("O2").Value = "=(COUNTIF(G:G," & Chr(34) & ">0" & Chr(34) & ")) / (Overview!F3)"
        Application.ActiveSheet.Range("O3").Value = "=1 - O2"

        'A: the number of users who has logged in
        Application.Worksheets("Overview").select() : Application.ActiveSheet.Range("F3").Value = "=counta(Stud_Usage!A5:A" & 5 + numUser_UT - 1 & ")"
        Application.ActiveSheet.Range("F3").font.size = 18


        'add a piechart, pict it at the center of the column.
        'pie chart illustrate the portion of students who didn't login.
        Application.ActiveSheet.Range("A8:A9").merge()
        Application.ActiveSheet.Range("A8").select()
        Dim myLeft As Double = Application.Selection.Left
        Dim myTop As Double = Application.Selection.Top

        Application.ActiveSheet.Range("D19").select()
        Dim myRight As Double = Application.Selection.Left
        Dim myBottom As Double = Application.Selection.Top
        ' The chart spans from A8's top-left corner to D19's top-left corner, inset 2 points on
        ' each side, hence the minus 4.
        Application.ActiveSheet.Shapes.AddChart(Excel.XlChartType.xlPieExploded, myLeft + 2, myTop + 2, myRight - myLeft - 4, myBottom - myTop - 4).select()

        Application.ActiveChart.SetSourceData(Source:=Application.Worksheets("Data_Login").Range("N2:O3"), PlotBy:=Excel.XlRowCol.xlColumns)
        Application.ActiveChart.Parent.Name = "perLogin"
        Application.ActiveSheet.Shapes("perLogin").Fill.Visible = False  'make the background of pie chart transparent
        Application.ActiveSheet.Shapes("perLogin").Line.Visible = False
        ' Point 2 is row N3, "Never logged in", which is drawn grey.
        Application.ActiveChart.SeriesCollection(1).Explosion = 4 : Application.ActiveChart.SeriesCollection(1).Points(2).Select()
        With Application.Selection.Format.Fill
            .ForeColor.RGB = ColorTranslator.ToOle(Color.LightGray)
            .ForeColor.TintAndShade = 0
            .ForeColor.Brightness = -0.25
            .Transparency = 0
            .Solid()
        End With

        'write some explnation text under the chart
        Application.ActiveSheet.Range("A19").Value = "=ROUND(100*Data_Login!O2,1) &" & Chr(34) & "% of students have logged into the course website at least for once." & Chr(34)
        Application.ActiveSheet.Range("A19").font.size = 12

        ' A8 shows O2 as a percentage with one decimal, e.g. 0.8333 gives "83.3%".
        Application.ActiveSheet.Range("A8").Value = "=ROUND(100*Data_Login!O2,1) &" & Chr(34) & "%" & Chr(34)

        'add a chart to show the num of logins of students.
        'selection.
        Application.ActiveSheet.Range("E8").select()
        myLeft = Application.Selection.Left
        myTop = Application.Selection.Top

        Application.ActiveSheet.Range("O20").select()
        myRight = Application.Selection.Left
        myBottom = Application.Selection.Top

        Application.ActiveSheet.Shapes.AddChart(Excel.XlChartType.xlLine, myLeft + 2, myTop + 2, myRight - myLeft - 4, myBottom - myTop - 4).select()

        Application.ActiveChart.SetSourceData(Source:=Application.Worksheets("Data_Login").Range("K1:L" & lastDateRow), PlotBy:=Excel.XlRowCol.xlColumns)
        With Application.ActiveChart
            .Parent.Name = "courseLogin"
            .Legend.Delete()
        End With

        'value axis title, a bug for office2010. fix on excel 2013
        With Application.ActiveChart.Axes(Excel.XlAxisType.xlValue, Excel.XlAxisGroup.xlPrimary)
            .HasTitle = True
            .AxisTitle.Text = "Number of logins"
        End With

        ' This assumes courseLogin is the second chart on Overview, so the sheet must hold no
        ' other chart before this step.
        Application.ActiveSheet.ChartObjects(2).Select()
        Application.ActiveChart.ChartTitle.Delete()

        'transparent
        Application.ActiveSheet.Shapes("courseLogin").Fill.Visible = False  'make the background transparent
        Application.ActiveSheet.Shapes("courseLogin").Line.Visible = False
        'vertical alignment for labels' horizontal axis
        With Application.ActiveChart.Axes(Excel.XlAxisType.xlCategory).TickLabels
            .Alignment = Excel.Constants.xlCenter
            .Offset = 100
            .ReadingOrder = Excel.Constants.xlContext
            .Orientation = 90
        End With

        ' Get the last used row
        With Application.Worksheets("Data_info")
            ' The next free row holds only while column A has no blank cells, e.g. a header plus 5
            ' entries gives row 7.
            Dim lastRow As Integer = Application.WorksheetFunction.CountA(.range("A:A")) + 1
            t2 = DateTime.Now

            With .Range("A" & lastRow & ":B" & lastRow)
                .Value = New String() {Reflection.MethodBase.GetCurrentMethod.Name, (t2 - t1).ToString("hh\:mm\:ss")}
            End With
        End With
    End Sub
End Module
