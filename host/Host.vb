' The example host: it does Excel's part for the add-in and no more. It makes the add-in's Ribbon,
' shows one button per button of its CustomUI that calls the onAction Sub with the control, gives
' a Name Box to select a range (Sheet!A1:B5), presets the file dialogs' answers from the command
' line and, when closed, saves the active workbook where --book says.
'   Host.exe [--open FILE] [--saveas FILE] [--book FILE]
Imports System.Drawing
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Xml
Imports ExcelDna.Integration
Imports ExcelDna.Integration.CustomUI

Module Program
    <STAThread>
    Sub Main(args As String())
        Dim excel As Object = ExcelDnaUtil.Application
        Dim book As String = Nothing
        For i As Integer = 0 To args.Length - 2 Step 2
            ' Excel's dialogs give Windows paths, which the add-in splits on "\".
            Dim file As String = Path.GetFullPath(args(i + 1)).Replace("/", "\")
            Select Case args(i)
                Case "--open" : excel.OpenFilenameAnswer = file
                Case "--saveas" : excel.SaveAsFilenameAnswer = file
                Case "--book" : book = Path.GetFullPath(args(i + 1))
                Case Else : Throw New ArgumentException("Unknown option " & args(i))
            End Select
        Next
        Application.EnableVisualStyles()
        Application.Run(New HostForm(book))
    End Sub
End Module

''' <summary>The control a ribbon callback is handed: the button's id and tag.</summary>
Class RibbonControl
    Implements IRibbonControl

    Private ReadOnly _id As String, _tag As String

    Sub New(id As String, tag As String)
        _id = id
        _tag = tag
    End Sub

    Public ReadOnly Property Id As String Implements IRibbonControl.Id
        Get
            Return _id
        End Get
    End Property

    Public ReadOnly Property Tag As String Implements IRibbonControl.Tag
        Get
            Return _tag
        End Get
    End Property

    Public ReadOnly Property Context As Object Implements IRibbonControl.Context
        Get
            Return Nothing
        End Get
    End Property
End Class

Class HostForm
    Inherits Form

    Private ReadOnly ribbon As New LAtool2_3.Ribbon()
    Private ReadOnly book As String
    Private ReadOnly nameBox As New TextBox() With {.Name = "NameBox", .Width = 220}

    Sub New(book As String)
        Me.book = book
        Dim ui As New XmlDocument()
        ui.LoadXml(ribbon.GetCustomUI("Microsoft.Excel.Workbook"))
        Dim panel As New FlowLayoutPanel() With {.FlowDirection = FlowDirection.TopDown, .AutoSize = True,
                                                 .AutoSizeMode = AutoSizeMode.GrowAndShrink, .WrapContents = False}
        panel.Controls.Add(nameBox)
        AddHandler nameBox.KeyDown, AddressOf NameBoxKeyDown
        For Each tab As XmlElement In ui.SelectNodes("//*[local-name()='tab']")
            Text = tab.GetAttribute("label")
            For Each group As XmlElement In tab.SelectNodes("*[local-name()='group']")
                Dim box As New GroupBox() With {.Text = group.GetAttribute("label"), .AutoSize = True,
                                                .AutoSizeMode = AutoSizeMode.GrowAndShrink}
                Dim buttons As New FlowLayoutPanel() With {.Location = New Point(6, 20), .AutoSize = True,
                                                           .AutoSizeMode = AutoSizeMode.GrowAndShrink, .WrapContents = False}
                For Each b As XmlElement In group.SelectNodes("*[local-name()='button']")
                    Dim button As New Button() With {.Name = b.GetAttribute("id"), .Text = b.GetAttribute("label"),
                                                     .AutoSize = True}
                    Dim control As New RibbonControl(b.GetAttribute("id"), b.GetAttribute("tag"))
                    Dim onAction As String = b.GetAttribute("onAction")
                    AddHandler button.Click, Sub() RunCallback(onAction, control)
                    buttons.Controls.Add(button)
                Next
                box.Controls.Add(buttons)
                panel.Controls.Add(box)
            Next
        Next
        Controls.Add(panel)
        AutoSize = True
        AutoSizeMode = AutoSizeMode.GrowAndShrink
    End Sub

    ''' <summary>Calls the ribbon's Sub by name; an exception that gets out is reported, as Excel does.</summary>
    Private Sub RunCallback(onAction As String, control As IRibbonControl)
        Try
            CallByName(ribbon, onAction, CallType.Method, control)
        Catch ex As Exception
            Dim inner As Exception = ex
            While TypeOf inner Is TargetInvocationException AndAlso inner.InnerException IsNot Nothing
                inner = inner.InnerException
            End While
            MsgBox(inner.Message, MsgBoxStyle.Critical, onAction)
        End Try
    End Sub

    ''' <summary>As Excel's Name Box: "Sheet!A1:B5", "A1:B5" or areas joined by commas select that range.</summary>
    Private Sub NameBoxKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Enter Then Return
        e.SuppressKeyPress = True
        Dim sheet As String = Nothing
        Dim areas As New List(Of String)
        For Each part In nameBox.Text.Split(","c)
            Dim bang As Integer = part.LastIndexOf("!"c)
            If bang >= 0 Then
                sheet = part.Substring(0, bang).Trim().Trim("'"c).Replace("''", "'")
                part = part.Substring(bang + 1)
            End If
            areas.Add(part.Trim())
        Next
        Try
            Dim excel As Object = ExcelDnaUtil.Application
            If sheet IsNot Nothing Then excel.Worksheets(sheet).Select()
            excel.ActiveSheet.Range(String.Join(",", areas)).Select()
        Catch ex As Exception
            MsgBox("Reference isn't valid." & vbCrLf & ex.Message, MsgBoxStyle.Exclamation, "Name Box")
        End Try
    End Sub

    ''' <summary>With --book, the active workbook is saved there as .xlsx when the window closes.</summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        If book Is Nothing Then Return
        Try
            Dim excel As Object = ExcelDnaUtil.Application
            If excel.ActiveWorkbook IsNot Nothing Then excel.ActiveWorkbook.SaveAs(book, FileFormat:=51)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Saving " & book)
        End Try
    End Sub
End Class
