' Formats worksheet ranges through the Excel selection: one routine outlines a given range with a
' medium border, and the other rebuilds an icon-set conditional format on each usage column of the
' Stud_Usage sheet. Both routines select their target first and then configure
' Application.Selection, so they change the active sheet's selection as a side effect. The
' icon-set routine depends on the module field numUser_UT to decide how many rows each column
' covers.
Imports ExcelDna.Integration
Imports Microsoft.Office.Interop


Partial Module solrazoLATool

    ''' <summary>
    ''' Row count for the Stud_Usage icon ranges; for 10, each column range covers rows 5 to 14, and
    ''' at zero the end row falls to 4, above the start row.
    ''' </summary>
    Private numUser_UT As Integer

    ''' <summary>
    ''' Draws a continuous medium line on all four outer edges and clears diagonal and interior
    ''' lines, so a multi-cell range gets a box with no inner grid.
    ''' </summary>
    Private Sub drawBorder(ByVal range1 As String)
        Application.ActiveSheet.Range(range1).Select() 'e.g. range1 "F3:T3"'
        With Application.Selection.Borders(Excel.XlBordersIndex.xlDiagonalDown)
            .LineStyle = ClassConstant.UnclassifiedConstants.xlNone
        End With
        With Application.Selection.Borders(Excel.XlBordersIndex.xlDiagonalUp)
            .LineStyle = ClassConstant.UnclassifiedConstants.xlNone
        End With
        With Application.Selection.Borders(Excel.XlBordersIndex.xlEdgeLeft)
            .LineStyle = Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Excel.XlBorderWeight.xlMedium
        End With
        With Application.Selection.Borders(Excel.XlBordersIndex.xlEdgeTop)
            .LineStyle = Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Excel.XlBorderWeight.xlMedium
        End With
        With Application.Selection.Borders(Excel.XlBordersIndex.xlEdgeBottom)
            .LineStyle = Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Excel.XlBorderWeight.xlMedium
        End With
        With Application.Selection.Borders(Excel.XlBordersIndex.xlEdgeRight)
            .LineStyle = Excel.XlLineStyle.xlContinuous
            .ColorIndex = 0
            .TintAndShade = 0
            .Weight = Excel.XlBorderWeight.xlMedium
        End With
        With Application.Selection.Borders(Excel.XlBordersIndex.xlInsideVertical)
            .LineStyle = ClassConstant.UnclassifiedConstants.xlNone
        End With
        With Application.Selection.Borders(Excel.XlBordersIndex.xlInsideHorizontal)
            .LineStyle = ClassConstant.UnclassifiedConstants.xlNone
        End With
    End Sub

    Private Sub ApplyIconSetCF_StudUsage()
        Application.Worksheets("Stud_Usage").Select()


        Dim colUsemin As Integer = 3
        Dim rowStart As Integer = 5

        Dim it As Integer = 1
        Dim colLetter1 As String

        ' it runs from 1 to 17, so column numbers 3 through 19 are formatted, starting at
        ' colUsemin.
        Do While (it < 18)
            colLetter1 = ColumnLetter(colUsemin - 1 + it)
            Application.ActiveSheet.Range(colLetter1 + CStr(rowStart) + ":" + colLetter1 + CStr(rowStart - 1 + numUser_UT)).Select()
            ' Deleting first keeps reruns from stacking duplicate rules; the added rule is then
            ' promoted to first priority, so FormatConditions(1) below refers to it.
            Application.Selection.FormatConditions.Delete()
            Application.Selection.FormatConditions.AddIconSetCondition()
            Application.Selection.FormatConditions(Application.Selection.FormatConditions.Count).SetFirstPriority()
            With Application.Selection.FormatConditions(1)
                .ReverseOrder = False
                .ShowIconOnly = False
                .IconSet = 19
            End With
            With Application.Selection.FormatConditions(1).IconCriteria(1)
                .Icon = 47
            End With
            ' The second and third criteria use thresholds 5 and 95 with the operators given,
            ' while the first criterion has no threshold and only sets an icon.
            With Application.Selection.FormatConditions(1).IconCriteria(2)
                .Type = 5
                .Value = 5
                .Operator = 5
                .Icon = -1
            End With
            With Application.Selection.FormatConditions(1).IconCriteria(3)
                .Type = 5
                .Value = 95
                .Operator = 7
                .Icon = 45
            End With
            it = it + 1
        Loop

    End Sub

End Module
