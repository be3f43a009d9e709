''' <summary>
''' Windows Forms form whose Load and Label1 click handlers are wired but have empty bodies.
''' </summary>
Public Class progressBox

    Private Sub progressBox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub


    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click

    End Sub
End Class
