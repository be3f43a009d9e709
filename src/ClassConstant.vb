''' <summary>
''' Excel's constants under the names the add-in uses, with Excel's values, so that the code can name
''' them without the interop's enumerations.
''' </summary>
Public Class ClassConstant

    ''' <summary>
    ''' xlNone and xlUnderlineStyleNone in XlUnderlineStyle have the same value, -4142, so either
    ''' name gives Excel the same number.
    ''' </summary>
    Public Enum UnclassifiedConstants
        xlAutomatic = -4105
        xlBelow = 1
        xlBottom = -4107
        xlCenter = -4108
        xlContext = -5002
        xlLeft = -4131
        xlNone = -4142
        xlTop = -4160
    End Enum

    Public Enum XlAxisType
        xlCategory = 1
        xlValue = 2
    End Enum

    Public Enum XlBorderWeight
        xlThin = 2
    End Enum

    ''' <summary>
    ''' The six indexes run from 7 to 12 without gaps, so a loop from xlEdgeLeft to
    ''' xlInsideHorizontal reaches each edge once.
    ''' </summary>
    Public Enum XlBordersIndex
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
        xlInsideVertical = 11
        xlInsideHorizontal = 12
    End Enum

    ''' <summary>
    ''' These enums take VB's default Integer type, so negative members such as xlXYScatter pass to
    ''' Excel unchanged.
    ''' </summary>
    Public Enum XlChartType
        xlXYScatter = -4169
        xlXYScatterSmooth = 72
        xlXYScatterLinesNoMarkers = 75
    End Enum

    Public Enum XlConditionValueTypes
        xlConditionValueNumber = 0
        xlConditionValueFormula = 4
    End Enum

    Public Enum XlDataBarBorderType
        xlDataBarBorderNone = 0
    End Enum

    Public Enum XlDataBarFillType
        xlDataBarFillSolid = 0
    End Enum

    Public Enum XlDataBarNegativeColorType
        xlDataBarSameAsPositive = 1
    End Enum

    Public Enum XlDirection
        xlToRight = -4161
    End Enum

    Public Enum XlLineStyle
        xlContinuous = 1
    End Enum

    Public Enum XlPattern
        xlPatternSolid = 1
    End Enum

    Public Enum XlSheetVisibility
        xlSheetHidden = 0
    End Enum

    Public Enum XlSortDataOption
        xlSortNormal = 0
    End Enum

    Public Enum XlSortMethod
        xlPinYin = 1
    End Enum

    Public Enum XlSortOrder
        xlAscending = 1
    End Enum

    ''' <summary>
    ''' Accent N has the value N + 4. For example, Accent2 is 6 and Accent5 is 9. No member here has
    ''' the value 4.
    ''' </summary>
    Public Enum XlThemeColor
        xlThemeColorDark1 = 1
        xlThemeColorLight1 = 2
        xlThemeColorDark2 = 3
        xlThemeColorAccent1 = 5
        xlThemeColorAccent2 = 6
        xlThemeColorAccent5 = 9
    End Enum

    ''' <summary>
    ''' xlUnderlineStyleNone equals xlNone above, so comparing against either matches the same font
    ''' setting.
    ''' </summary>
    Public Enum XlUnderlineStyle
        xlUnderlineStyleNone = -4142
        xlUnderlineStyleSingle = 2
    End Enum

    Public Enum XlYesNoGuess
        xlYes = 1
    End Enum

End Class
