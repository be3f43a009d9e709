' Stand-in for Microsoft Excel: the enumerations that the add-in names through the Excel namespace,
' with Excel's values. Only the members the add-in uses (and the siblings the stand-in itself needs).
Namespace Microsoft.Office.Interop.Excel

    Public Enum Constants
        xlCenter = -4108
        xlContext = -5002
    End Enum

    Public Enum XlAxisGroup
        xlPrimary = 1
        xlSecondary = 2
    End Enum

    Public Enum XlAxisType
        xlCategory = 1
        xlValue = 2
    End Enum

    Public Enum XlBorderWeight
        xlThin = 2
        xlMedium = -4138
    End Enum

    Public Enum XlBordersIndex
        xlDiagonalDown = 5
        xlDiagonalUp = 6
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
        xlInsideVertical = 11
        xlInsideHorizontal = 12
    End Enum

    Public Enum XlChartType
        xlLine = 4
        xlBarClustered = 57
        xlLineMarkers = 65
        xlPieExploded = 69
    End Enum

    Public Enum XlDirection
        xlDown = -4121
        xlToLeft = -4159
        xlToRight = -4161
        xlUp = -4162
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
    End Enum

    Public Enum XlRowCol
        xlRows = 1
        xlColumns = 2
    End Enum

    Public Enum XlSheetVisibility
        xlSheetVisible = -1
        xlSheetHidden = 0
        xlSheetVeryHidden = 2
    End Enum

    Public Enum XlSparkType
        xlSparkLine = 1
        xlSparkColumn = 2
        xlSparkColumnStacked100 = 3
    End Enum

    Public Enum XlUnderlineStyle
        xlUnderlineStyleSingle = 2
    End Enum

    Public Enum XlVAlign
        xlVAlignTop = -4160
    End Enum

    Public Enum XlYesNoGuess
        xlGuess = 0
        xlYes = 1
        xlNo = 2
    End Enum

    Public Enum XlFileFormat
        xlOpenXMLWorkbook = 51
    End Enum

End Namespace
