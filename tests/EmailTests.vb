Imports System.Windows.Forms
Imports LAtool2_3

Public Class EmailTests
    ''' <summary>
    ''' The usage sheet is activated first because the address is resolved on the active sheet; the
    ''' students are listed from row 5 of column A.
    ''' </summary>
    Private Shared Sub SelectUsers(address As String)
        Excel.Worksheets("Stud_Usage").Select()
        Excel.ActiveSheet.Range(address).Select()
    End Sub

    <Fact>
    Public Sub EmailListGivesEachSelectedAddressOnce()
        OnUiThread(Sub()
                       ImportTests.Import()
                       ' A5:A8 are the four sample students, s001 to s004.
                       SelectUsers("A5:A8")
                       Call New Ribbon().EDCLAToolButton5_1(Nothing)
                       Dim list = System.Windows.Forms.Application.OpenForms.OfType(Of emailList).Single()
                       ' Every address, the last included, is followed by "; ", so the expected
                       ' text ends with a separator.
                       Assert.Equal("s001@students.example; s002@students.example; s003@students.example; s004@students.example; ",
                                    list.Controls.Find("TextBox1", True).Single().Text)
                       list.Close()
                       ' This selection has two areas and skips A7, so s003 must be absent; it
                       ' shows that every area of the selection is read, not only the first.
                       SelectUsers("A5:A6,A8")
                       Call New Ribbon().EDCLAToolButton5_1(Nothing)
                       list = System.Windows.Forms.Application.OpenForms.OfType(Of emailList).Single()
                       Assert.Equal("s001@students.example; s002@students.example; s004@students.example; ",
                                    list.Controls.Find("TextBox1", True).Single().Text)
                   End Sub)
    End Sub

    <Fact>
    Public Sub OutlookDraftIsAddressedToTheSelectedStudents()
        OnUiThread(Sub()
                       ImportTests.Import()
                       SelectUsers("A5:A7")
                       ' Answering closes the notice box so the button can return; the draft form
                       ' is then found by its caption "Subject".
                       Dim shown = Answering(Sub() Call New Ribbon().EDCLAToolButton5_2(Nothing))
                       Assert.Equal({"Email via Outlook: Outlook will be opened."}, shown)
                       Dim draft = System.Windows.Forms.Application.OpenForms.Cast(Of Form).Single(Function(f) f.Text = "Subject")
                       ' The To field uses a different format from the email list: it starts with
                       ' " ; " and separates the addresses with " ; ".
                       Assert.Equal(" ; s001@students.example ; s002@students.example ; s003@students.example",
                                    draft.Controls.Find("To", True).Single().Text)
                   End Sub)
    End Sub
End Class
