Imports LAtool2_3

Public Class ImportTests
    ''' <summary>A new workbook with the sample archive imported; gives the messages shown.</summary>
    Friend Shared Function Import(Optional leaveOut As String = Nothing, Optional edit As Func(Of String, String, String) = Nothing) As List(Of String)
        ' A new workbook comes first because a second import into the same workbook is refused.
        Excel.Workbooks.Add()
        ' This presets the file dialog's reply to a freshly zipped sample, in which leaveOut can
        ' omit a file and edit can rewrite file text.
        Excel.OpenFilenameAnswer = SampleArchive(leaveOut, edit)
        Return Answering(Sub() Call New Ribbon().EDCLAToolButton1(Nothing))
    End Function

    ''' <summary>
    ''' Lists the active workbook's sheet names in the order they are enumerated.
    ''' </summary>
    Friend Shared Function SheetNames() As List(Of String)
        Dim names As New List(Of String)
        For Each ws In Excel.ActiveWorkbook.Worksheets
            names.Add(ws.Name)
        Next
        Return names
    End Function

    <Fact>
    Public Sub ImportBuildsTheReportSheets()
        OnUiThread(Sub()
                       Dim shown = Import()
                       Assert.Equal(1, shown.Count)
                       Assert.StartsWith("Data extraction: The data extraction has been completed.", shown(0))
                       ' Subset only requires these sheets to be present; the import may add
                       ' others as well.
                       Assert.Subset(New HashSet(Of String)(SheetNames()), New HashSet(Of String) From {"Data_info", "Overview", "Stud_Usage", "Data_userTable", "Data_accTable", "Data_Login"})
                       Dim usage = Excel.Worksheets("Stud_Usage")
                       ' The usage sheet lists the students from row 5, in id order.
                       Assert.Equal({"s001", "s002", "s003", "s004"}, {usage.Range("A5").Value, usage.Range("A6").Value, usage.Range("A7").Value, usage.Range("A8").Value})
                       ' The period runs from the first to the last student event; the EST event of
                       ' 2 July 23:00 is 3 July 12:00 here, so it is neither.
                       Assert.Equal(New Date(2017, 7, 3, 9, 15, 0), Excel.Worksheets("Overview").Range("B4").Value)
                       Assert.Equal(New Date(2017, 7, 6, 8, 0, 0), Excel.Worksheets("Overview").Range("C4").Value)
                       ' Views (E) are counted for the two documents; the forum item has no content id and no count.
                       Dim content = Excel.Worksheets("Data_contentTable")
                       ' The forum item's content id cell is empty, so it reads back as Nothing.
                       Assert.Equal({"_20_1", "_21_1", Nothing}, {content.Range("C2").Value, content.Range("C3").Value, content.Range("C4").Value})
                       Assert.Equal({8.0, 6.0}, {CDbl(content.Range("E2").Value), CDbl(content.Range("E3").Value)})
                       Assert.Null(content.Range("E4").Value)
                       ' The pie slice of those who never logged in is light grey, as a BGR colour value.
                       Excel.Worksheets("Overview").Shapes("perLogin").Select()
                       ' The RGB colour is read through CInt and compared against the BGR value.
                       Assert.Equal(&HD3D3D3, CInt(Excel.ActiveChart.SeriesCollection(1).Points(2).Format.Fill.ForeColor.RGB))
                   End Sub)
    End Sub

    <Fact>
    Public Sub TrackingEventsOfStaffAndDroppedEventsAreLeftOut()
        OnUiThread(Sub()
                       Import()
                       Dim acc = Excel.Worksheets("Data_accTable")
                       Dim users As New List(Of String)
                       ' CountA counts the header plus the filled cells of column A, so rows 2 to
                       ' that count are the data rows, provided column A has no gaps.
                       For row = 2 To Excel.WorksheetFunction.CountA(acc.Range("A:A"))
                           users.Add(acc.Range("C" & row).Value)
                       Next
                       ' 23 rows remain once staff events and dropped events are left out, and
                       ' none of them belongs to t001.
                       Assert.Equal(23, users.Count)
                       Assert.DoesNotContain("t001", users)
                       ' 12:00 on 3 July is the converted time of the event logged in EST, which
                       ' shows that times are stored after conversion.
                       Assert.Equal(New Date(2017, 7, 3, 12, 0, 0), acc.Range("J9").Value)
                   End Sub)
    End Sub

    <Fact>
    Public Sub TrackingLogThatCannotBeReadStopsTheImportWithAnError()
        OnUiThread(Sub()
                       ' The last line of the log has too few fields.
                       Dim shown = Import(edit:=Function(name, text) If(name = "res00005.dat", text & "<TRACKINGEVENT>PAGE</TRACKINGEVENT>" & vbLf, text))
                       ' The error box is the only message, so no completion message follows the
                       ' failure.
                       Assert.Equal({"LAtool23: Error encountered. Restart the tool and try again. If problem still occurs, please contact support@mail.example"}, shown)
                   End Sub)
    End Sub

    <Fact>
    Public Sub SecondImportIsRefused()
        OnUiThread(Sub()
                       Import()
                       ' The sheet count taken before the second press must be unchanged after the
                       ' refusal.
                       Dim count As Integer = Excel.Worksheets.Count
                       Dim shown = Answering(Sub() Call New Ribbon().EDCLAToolButton1(Nothing))
                       Assert.Equal({"Reminder: The LMS data has already imported. To analyise the data of another course, please open a new worksheet to import data."}, shown)
                       Assert.Equal(count, Excel.Worksheets.Count)
                   End Sub)
    End Sub

    <Fact>
    Public Sub ArchiveWithoutManifestIsNotACourseArchive()
        OnUiThread(Sub()
                       ' The manifest is left out of the zip, so the archive is rejected and the
                       ' workbook keeps only Sheet1.
                       Dim shown = Import("imsmanifest.xml")
                       Assert.Equal({"Wrong archive: The file you select is not a standard Blackboard course archive. Pleaes check."}, shown)
                       Assert.Equal({"Sheet1"}, SheetNames())
                   End Sub)
    End Sub

    <Fact>
    Public Sub CancelledDialogAddsNoSheets()
        OnUiThread(Sub()
                       Excel.Workbooks.Add()
                       ' False is what GetOpenFilename returns when the dialog is cancelled, so
                       ' this imitates a cancel.
                       Excel.OpenFilenameAnswer = False
                       Dim shown = Answering(Sub() Call New Ribbon().EDCLAToolButton1(Nothing))
                       ' Messages are not checked here; the test only requires that no sheet was
                       ' added.
                       Assert.Equal({"Sheet1"}, SheetNames())
                   End Sub)
    End Sub
End Class
