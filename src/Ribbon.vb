' Ribbon callbacks for an Excel-DNA add-in, where each button handler forwards its click to one
' routine on solrazoLATool and keeps no state of its own. Every button handler wraps its call in
' Try/Catch, so an exception ends as a warning message box rather than escaping the callback.
' RunTagMacroWithID is the one generic handler and dispatches on the clicked control's own
' properties.
Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System
Imports ExcelDna.Integration
Imports ExcelDna.Integration.CustomUI

''' <summary>
''' ComVisible exposes the public subs to COM, which is the route by which the ribbon reaches its
''' callbacks by name.
''' </summary>
<ComVisible(True)> _
Public Class Ribbon
    Inherits ExcelRibbon

    ''' <summary>
    ''' The control's Tag is the first Application.Run argument and its Id the second, so one
    ''' callback can serve many controls. It has no Try/Catch, so its errors are not turned into a
    ''' message box.
    ''' </summary>
    Public Sub RunTagMacroWithID(ByVal ctl As IRibbonControl)
        Application.Run(ctl.Tag, ctl.Id)

    End Sub

    Public Sub EDCLAToolButton1(ByVal ctl As IRibbonControl)

        Try
            Call solrazoLATool.importData()
        Catch ex As Exception
            ' The exception's Message becomes the box text and its Source the title; every handler
            ' below repeats this.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, ex.Source)
        End Try

    End Sub

    Public Sub EDCLAToolButton2(ByVal ctl As IRibbonControl)

        Try
            Call solrazoLATool.runGrades
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, ex.Source)

        End Try

    End Sub

    Public Sub EDCLAToolButton3_1(ByVal ctl As IRibbonControl)

        Try
            Call solrazoLATool.runDFData()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, ex.Source)

        End Try

    End Sub

    Public Sub EDCLAToolButton3_2(ByVal ctl As IRibbonControl)

        Try
            Call solrazoLATool.exportDFData()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, ex.Source)

        End Try

    End Sub

    Public Sub EDCLAToolButton4(ByVal ctl As IRibbonControl)

        Try
            Call solrazoLATool.prediction_form()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, ex.Source)

        End Try

    End Sub

    Public Sub EDCLAToolButton5_1(ByVal ctl As IRibbonControl)

        Try
            Call solrazoLATool.emailStudents1
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, ex.Source)

        End Try
    End Sub

    Public Sub EDCLAToolButton5_2(ByVal ctl As IRibbonControl)

        Try
            Call solrazoLATool.emailStudents2
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, ex.Source)

        End Try

    End Sub

    Public Sub EDCLAToolButton6_1(ByVal ctl As IRibbonControl)

        Try
            Call solrazoLATool.aboutMe_fun()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, ex.Source)

        End Try

    End Sub

    Public Sub EDCLAToolButton6_2(ByVal ctl As IRibbonControl)

        Try
            Call solrazoLATool.aboutSheet_fun()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, ex.Source)

        End Try

    End Sub

End Class
