Imports System.Runtime.InteropServices
Imports ExcelDna.Integration.CustomUI
Imports LAtool2_3

''' <summary>A macro for Application.Run: records the argument it was run with.</summary>
Public Module TestMacros
    ''' <summary>
    ''' RecordRun sets this, and the test reads it after the ribbon has run the macro.
    ''' </summary>
    Public LastRunWith As Object

    Public Sub RecordRun(arg As Object)
        LastRunWith = arg
    End Sub
End Module

Public Class RibbonTests
    ''' <summary>
    ''' A minimal IRibbonControl that lets RunTagMacroWithID be called with a chosen Id and Tag;
    ''' Context stays Nothing.
    ''' </summary>
    Private Class Control
        Implements IRibbonControl
        Public Property Id As String Implements IRibbonControl.Id
        Public Property Tag As String Implements IRibbonControl.Tag
        Public ReadOnly Property Context As Object Implements IRibbonControl.Context
    End Class

    <Fact>
    Public Sub RunTagMacroRunsTheTagsMacroWithTheId()
        OnUiThread(Sub()
                       ' The Tag names the macro and the Id is passed to it as the argument, so
                       ' RecordRun stores "Button7".
                       Call New Ribbon().RunTagMacroWithID(New Control With {.Id = "Button7", .Tag = "RecordRun"})
                       Assert.Equal("Button7", TestMacros.LastRunWith)
                       ' An unknown macro name surfaces as a COMException from RunTagMacroWithID,
                       ' carrying Excel's "Cannot run the macro" message.
                       Dim failure = Assert.Throws(Of COMException)(Sub() Call New Ribbon().RunTagMacroWithID(New Control With {.Id = "Button8", .Tag = "NoSuchMacro"}))
                       Assert.StartsWith("Cannot run the macro 'NoSuchMacro'.", failure.Message)
                   End Sub)
    End Sub
End Class
