Imports System.Text.RegularExpressions
Imports LAtool2_3

Public Class GradesTests
    <Fact>
    Public Sub GradesGiveEachStudentTheFinalGradeOfEachItemsRule()
        OnUiThread(Sub()
                       ImportTests.Import()
                       ' A successful grade import shows no message box.
                       Dim shown = Answering(Sub() Call New Ribbon().EDCLAToolButton2(Nothing))
                       Assert.Empty(shown)
                       Dim grades = Excel.Worksheets("GradeCenter")
                       ' C3:G3 is a single row, so flattening the two-dimensional Value with Cast
                       ' lists the titles in column order.
                       Assert.Equal({"Quiz 1", "Quiz 2", "Quiz 3", "Quiz 4", "Quiz 5"}, CType(grades.Range("C3:G3").Value, Object(,)).Cast(Of Object)())
                       ' Last (the later attempt, though listed first), Highest, Lowest (s004's
                       ' override wins over its attempt), First (the earlier attempt), Average.
                       Dim expected = {{80.0, 42.0, 12.0, 5.0, 60.0},
                                       {65.0, 38.0, 18.0, 6.0, 40.0},
                                       {90.0, 30.0, 9.0, 8.0, 85.0},
                                       {55.0, 44.0, 19.0, 4.0, 65.0}}
                       ' Rows 4 to 7 hold s001 to s004, and the array is 1-based, hence the s + 1
                       ' and g + 1 below.
                       Dim actual As Object(,) = grades.Range("C4:G7").Value
                       For s = 0 To 3
                           For g = 0 To 4
                               Assert.Equal(expected(s, g), CDbl(actual(s + 1, g + 1)))
                           Next
                       Next
                       ' Only the bounds of a correlation coefficient are checked here, not its
                       ' value.
                       Dim correlation = Excel.Worksheets("Correlation").Range("B5").Value
                       Assert.InRange(CDbl(correlation), -1.0, 1.0)
                   End Sub)
    End Sub

    <Fact>
    Public Sub ACourseOfOneStudentOneDocumentAndOneGradeIsImportedWithItsGrade()
        OnUiThread(Sub()
                       ' Only s001 (and the instructor), Week 1 notes, and s001's later Quiz 1 attempt.
                       Dim shown = ImportTests.Import(edit:=Function(name, text)
                                                                Select Case name
                                                                    ' Drops the user lines with ids _4_1 to _6_1.
                                                                    Case "res00001.dat" : Return Regex.Replace(text, "<USER id=""_[456]_1"">.*\n", "")
                                                                    ' Drops the membership lines with ids _103_1 to
                                                                    ' _105_1.
                                                                    Case "res00002.dat" : Return Regex.Replace(text, "<COURSEMEMBERSHIP id=""_10[345]_1"">.*\n", "")
                                                                    ' Drops manifest items 2 and 3, leaving item 1.
                                                                    Case "imsmanifest.xml" : Return Regex.Replace(text, "<item identifier=""itm0000[23]"".*\n", "")
                                                                    Case "res00006.dat"
                                                                        ' (?s) lets .* cross line breaks, and being greedy
                                                                        ' it runs from the first definition's end to the
                                                                        ' closing list tag, so only the first outcome
                                                                        ' definition is kept.
                                                                        text = Regex.Replace(text, "(?s)(</OUTCOMES></OUTCOMEDEFINITION>).*(</OUTCOMEDEFINITIONS>)", "$1$2")
                                                                        ' The lazy .*? stops at the first closing tag, so
                                                                        ' only attempt _1_1 is removed; without (?s) that
                                                                        ' attempt has to sit on a single line.
                                                                        Return Regex.Replace(Regex.Replace(text, "<OUTCOME id=""_[234]_1"">.*\n", ""), "<ATTEMPT id=""_1_1"">.*?</ATTEMPT>", "")
                                                                End Select
                                                                Return text
                                                            End Function)
                       ' Assert.Single fails unless exactly one message was shown, and returns
                       ' that message for the StartsWith check.
                       Assert.StartsWith("Data extraction: The data extraction has been completed.", Assert.Single(shown))
                       Assert.Empty(Answering(Sub() Call New Ribbon().EDCLAToolButton2(Nothing)))
                       Dim grades = Excel.Worksheets("GradeCenter")
                       ' With one student and one item left, the grade sits in the first data
                       ' cell, C4, under the Quiz 1 heading in C3.
                       Assert.Equal({"s001", "Quiz 1", 80.0}, {grades.Range("A4").Value, grades.Range("C3").Value, CDbl(grades.Range("C4").Value)})
                   End Sub)
    End Sub

    <Fact>
    Public Sub GradesBeforeAnImportAskForTheImport()
        OnUiThread(Sub()
                       ' With no workbook open, Import grades, Export forum posts and Prediction each stop at the reminder.
                       While Excel.ActiveWorkbook IsNot Nothing
                           Excel.ActiveWorkbook.Close()
                       End While
                       ' Each of the three buttons must show exactly the one reminder when no
                       ' workbook is open.
                       For Each callback As Action In {Sub() Call New Ribbon().EDCLAToolButton2(Nothing), Sub() Call New Ribbon().EDCLAToolButton3_2(Nothing),
                                                        Sub() Call New Ribbon().EDCLAToolButton4(Nothing)}
                           Assert.Equal({"Import data first: Please import data first"}, Answering(callback))
                       Next
                       ' The second case: a workbook is open but holds none of the import's
                       ' sheets.
                       Excel.Workbooks.Add()
                       Dim shown = Answering(Sub() Call New Ribbon().EDCLAToolButton2(Nothing))
                       Assert.Equal({"Import data first: Please import data first"}, shown)
                       Assert.Equal({"Sheet1"}, ImportTests.SheetNames())
                   End Sub)
    End Sub
End Class
