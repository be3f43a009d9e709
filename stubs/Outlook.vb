' Stand-in for Microsoft Outlook (the COM server Outlook.Application that the add-in reaches
' through CreateObject): it is not on this machine. A mail item keeps its fields and Display shows
' the draft in a window; nothing is sent. Only the members the add-in calls.
Imports System.Drawing
Imports System.Windows.Forms

Namespace Outlook

    Public Class Application
        ''' <summary>A new item of the given type; only 0 (olMailItem) is made here.</summary>
        Public Function CreateItem(itemType As Integer) As MailItem
            If itemType <> 0 Then Throw New ArgumentException("Only mail items (olMailItem = 0) can be created.", NameOf(itemType))
            Return New MailItem()
        End Function
    End Class

    Public Class MailItem
        Public Property [To] As String = ""
        Public Property Subject As String = ""
        Public Property Body As String = ""

        ''' <summary>Shows the draft in a modeless window titled with the subject, as Outlook opens an inspector.</summary>
        Public Sub Display()
            Dim form As New Form() With {.Text = Subject, .ClientSize = New Size(520, 320),
                                         .StartPosition = FormStartPosition.CenterScreen}
            Dim grid As New TableLayoutPanel() With {.Dock = DockStyle.Fill, .ColumnCount = 2, .RowCount = 3,
                                                    .Padding = New Padding(6)}
            grid.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
            grid.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 100))
            grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            grid.RowStyles.Add(New RowStyle(SizeType.AutoSize))
            grid.RowStyles.Add(New RowStyle(SizeType.Percent, 100))
            AddField(grid, 0, "To", [To], False)
            AddField(grid, 1, "Subject", Subject, False)
            AddField(grid, 2, "Body", Body, True)
            form.Controls.Add(grid)
            form.Show()
        End Sub

        Private Shared Sub AddField(grid As TableLayoutPanel, row As Integer, caption As String, value As String, multiline As Boolean)
            grid.Controls.Add(New Label() With {.Text = caption, .AutoSize = True, .Anchor = AnchorStyles.Left Or AnchorStyles.Top,
                                                .Margin = New Padding(3, 6, 3, 3)}, 0, row)
            Dim box As New TextBox() With {.Name = caption, .Text = value, .ReadOnly = True, .Multiline = multiline,
                                           .Dock = DockStyle.Fill}
            If multiline Then box.ScrollBars = ScrollBars.Vertical
            grid.Controls.Add(box, 1, row)
        End Sub
    End Class
End Namespace
