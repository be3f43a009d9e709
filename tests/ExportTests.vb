Imports System.IO
Imports ClosedXML.Excel
Imports LAtool2_3

''' <summary>
''' Export needs the forum report sheet. The save dialog's reply is read from
''' Excel.SaveAsFilenameAnswer, so each case sets it before pressing the button.
''' </summary>
Public Class ExportTests
    <Fact>
    Public Sub ExportSavesThePostsToAWorkbook()
        OnUiThread(Sub()
                       ForumTests.ForumReport()
                       ' A cancelled dialog saves nothing and leaves the screen updating.
                       Excel.SaveAsFilenameAnswer = False
                       ' A cancelled save shows no box at all, and ScreenUpdating must be on again
                       ' afterwards.
                       Assert.Empty(Answering(Sub() Call New Ribbon().EDCLAToolButton3_2(Nothing)))
                       Assert.True(Excel.ScreenUpdating)
                       ' The GUID gives each run its own file, so a file left by an earlier run
                       ' cannot satisfy the checks below.
                       Dim target As String = Path.Combine(Path.GetTempPath(), "posts-" & Guid.NewGuid().ToString("N") & ".xlsx")
                       Excel.SaveAsFilenameAnswer = target
                       Dim shown = Answering(Sub() Call New Ribbon().EDCLAToolButton3_2(Nothing))
                       Assert.Equal({"DF report: The posts from discusson forum have been exported successfully."}, shown)
                       Assert.Equal("DiscussionForum", Excel.ActiveSheet.Name)
                       ' The file is read back with ClosedXML rather than through Excel, so the
                       ' checks see what was actually written to disk.
                       Using book As New XLWorkbook(target)
                           Dim sheet = book.Worksheet(1)
                           Assert.Equal("Group Name", sheet.Cell("A1").GetString())
                           Assert.Equal("post status", sheet.Cell("K1").GetString())
                           ' One header row plus the eight posts, which match the eight post ids
                           ' checked in ForumTests, puts the last used row at 9.
                           Assert.Equal(9, sheet.LastRowUsed().RowNumber())
                           Assert.Equal("Hello, I am Ann. I like statistics.", sheet.Cell("J2").GetString())
                           Assert.Equal("Group A", sheet.Cell("A8").GetString())
                       End Using
                   End Sub)
    End Sub

    <Fact>
    Public Sub ExportBeforeTheReportAsksForTheReport()
        OnUiThread(Sub()
                       ImportTests.Import()
                       ' A real filename is given so that a dialog, if one were reached, would not
                       ' cancel; the message shows the export stops before any dialog.
                       Excel.SaveAsFilenameAnswer = Path.Combine(Path.GetTempPath(), "never.xlsx")
                       Dim shown = Answering(Sub() Call New Ribbon().EDCLAToolButton3_2(Nothing))
                       Assert.Equal({"DF report: Please generate forum report first."}, shown)
                   End Sub)
    End Sub
End Class
