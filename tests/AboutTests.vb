Imports System.Windows.Forms
Imports LAtool2_3

Public Class AboutTests
    <Fact>
    Public Sub AboutShowsTheAddInAndItsVersion()
        OnUiThread(Sub()
                       Call New Ribbon().EDCLAToolButton6_1(Nothing)
                       Dim about = System.Windows.Forms.Application.OpenForms.OfType(Of aboutMe).Single()
                       Assert.Contains("xll 2.1", about.Controls.OfType(Of Label).Single().Text)
                   End Sub)
    End Sub
End Class
