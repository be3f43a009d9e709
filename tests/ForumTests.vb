Imports LAtool2_3

Public Class ForumTests
    ''' <summary>The sample imported and its forum report made; gives the report's messages.</summary>
    Friend Shared Function ForumReport() As List(Of String)
        ' Imports the sample into a new workbook, then presses the forum report button, so callers
        ' get both the import's sheets and the report's.
        ImportTests.Import()
        Return Answering(Sub() Call New Ribbon().EDCLAToolButton3_1(Nothing))
    End Function

    ''' <summary>
    ''' Range.Value gives a 1-based two-dimensional array, so both loops start at 1. Each row comes
    ''' back as its cells' text joined by "|". A single-cell range gives a scalar instead of an
    ''' array, so callers pass ranges of two or more cells.
    ''' </summary>
    Private Shared Function Rows(sheet As String, range As String) As List(Of String)
        Dim values As Object(,) = Excel.Worksheets(sheet).Range(range).Value
        Dim result As New List(Of String)
        For i = 1 To UBound(values, 1)
            Dim cells As New List(Of String)
            For j = 1 To UBound(values, 2)
                ' Blank cells come back as Nothing and are turned into "", so CStr never sees
                ' them.
                cells.Add(If(values(i, j) Is Nothing, "", CStr(values(i, j))))
            Next
            result.Add(String.Join("|", cells))
        Next
        Return result
    End Function

    <Fact>
    Public Sub ForumReportListsAuthorsAndForumsWithTheirPosts()
        OnUiThread(Sub()
                       Dim shown = ForumReport()
                       Assert.Single(shown)
                       ' StartsWith is used because the report message goes on past the checked
                       ' text; a second report's message lacks this trailing space.
                       Assert.StartsWith("DF report: The discussion forum report has been generated. ", shown(0))
                       Assert.Equal("DiscussionForum", Excel.ActiveSheet.Name)
                       ' Rank, forum, author, views, posts.
                       Assert.Equal({"1|Course forum|s001|2|3", "2|Course forum|s002|1|1", "2|Course forum|s003|1|1",
                                     "2|Group A forum|s002|1|1", "2|Group A forum|s004|2|1", "6|Course forum|s004|0|0"},
                                    Rows("DiscussionForum", "A17:E22"))
                       ' Forum, posts (the instructor's included).
                       Assert.Equal({"Course forum|6", "Group A forum|2"}, Rows("DiscussionForum", "N17:O18"))
                       ' Days since the last post (I), as of the last post day: s001 posted last on it, s002 a day before.
                       Assert.Equal({"0", "1"}, Rows("DiscussionForum", "J17:J18"))
                       ' One sparkline group each on G (posts a day) and F (average words a day), one line an author row.
                       Dim report = Excel.Worksheets("DiscussionForum")
                       ' Each source range covers rows 2 to 7 of the by-author data sheet: six
                       ' rows for the six author rows 17 to 22, with three day columns each.
                       For Each expected In {Tuple.Create("G17", "Data_df_byauthor!AK2:AM7"), Tuple.Create("F17", "Data_df_byauthor!AO2:AQ7")}
                           Dim groups = report.Range(expected.Item1).SparklineGroups
                           ' A count of 1 means a single group spans the whole column, rather than
                           ' one group per cell.
                           Assert.Equal(1, groups.Count)
                           Assert.Equal(expected.Item2, groups(1).SourceData)
                       Next
                   End Sub)
    End Sub

    <Fact>
    Public Sub PostsKeepTheirParentsAndTheirTimeZones()
        OnUiThread(Sub()
                       ' The messages are ignored here; the report is made only for the data
                       ' sheets it fills.
                       ForumReport()
                       ' Post id, parent post id; "-" starts a thread.
                       Assert.Equal({"41|-", "42|41", "43|42", "44|41", "45|-", "46|45", "51|-", "52|51"}, Rows("Data_df_bypost", "J2:K9"))
                       ' 22:30 EDT is 10:30 the next day here.
                       Assert.Equal(New Date(2017, 7, 5, 10, 30, 0), Excel.Worksheets("Data_df_bypost").Range("F3").Value)
                   End Sub)
    End Sub

    <Fact>
    Public Sub SecondReportOnlyReselectsIt()
        OnUiThread(Sub()
                       ' Overview is selected first so the test can see that a second press
                       ' switches back to the existing report.
                       ForumReport()
                       Excel.Worksheets("Overview").Select()
                       Dim count As Integer = Excel.Worksheets.Count
                       Dim shown = Answering(Sub() Call New Ribbon().EDCLAToolButton3_1(Nothing))
                       Assert.Equal({"DF report: The discussion forum report has been generated."}, shown)
                       Assert.Equal("DiscussionForum", Excel.ActiveSheet.Name)
                       ' An unchanged sheet count shows that nothing is rebuilt; the message also
                       ' lacks the extra text the first run adds.
                       Assert.Equal(count, Excel.Worksheets.Count)
                   End Sub)
    End Sub

    <Fact>
    Public Sub ReportBeforeAnImportAsksForTheImport()
        OnUiThread(Sub()
                       ' A blank workbook has none of the import's sheets, so the report must stop
                       ' at the reminder and add no sheet.
                       Excel.Workbooks.Add()
                       Dim shown = Answering(Sub() Call New Ribbon().EDCLAToolButton3_1(Nothing))
                       Assert.Equal({"Import data first: Please import data first"}, shown)
                       Assert.Equal({"Sheet1"}, ImportTests.SheetNames())
                   End Sub)
    End Sub
End Class
