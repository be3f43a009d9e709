Imports System.Windows.Forms
Imports LAtool2_3

''' <summary>
''' Each test presses one of the ribbon's About buttons on the shared UI thread, then finds the form
''' it opened among Application.OpenForms.
''' </summary>
Public Class AboutTests
    <Fact>
    Public Sub AboutShowsTheAddInAndItsVersion()
        OnUiThread(Sub()
                       Call New Ribbon().EDCLAToolButton6_1(Nothing)
                       Dim about = System.Windows.Forms.Application.OpenForms.OfType(Of aboutMe).Single()
                       ' Single requires the about form to hold exactly one Label, and that label
                       ' must include "xll 2.1".
                       Assert.Contains("xll 2.1", about.Controls.OfType(Of Label).Single().Text)
                   End Sub)
    End Sub

    ''' <summary>
    ''' Closing the form before returning leaves exactly one aboutSheet open on the next call, so
    ''' its Single lookup does not fail.
    ''' </summary>
    Private Shared Function AboutSheetTitle() As String
        Call New Ribbon().EDCLAToolButton6_2(Nothing)
        Dim about = System.Windows.Forms.Application.OpenForms.OfType(Of aboutSheet).Single()
        Dim title As String = about.Controls.Find("GroupBox1", True).Single().Text
        about.Close()
        Return title
    End Function

    <Fact>
    Public Sub AboutThisSheetDescribesTheActiveSheet()
        OnUiThread(Sub()
                       ImportTests.Import()
                       ' The title follows the active sheet: Overview is active right after
                       ' import, then Stud_Usage once selected, and a new workbook's sheet gets
                       ' the generic title.
                       Assert.Equal("Overview", AboutSheetTitle())
                       Excel.Worksheets("Stud_Usage").Select()
                       Assert.Equal("Student usage", AboutSheetTitle())
                       Excel.Workbooks.Add()
                       Assert.Equal("About this sheet", AboutSheetTitle())
                   End Sub)
    End Sub
End Class
