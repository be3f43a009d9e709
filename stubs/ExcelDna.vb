' Stand-in for Excel-DNA, the loader that runs the add-in inside Excel: it is not served here.
' It hands the add-in the Excel stand-in's Application and gives the ribbon its CustomUI from the
' add-in's .dna file beside its assembly. Only the members the add-in and its host call.
Imports System.IO
Imports System.Xml

Namespace ExcelDna.Integration
    Public NotInheritable Class ExcelDnaUtil
        Private Sub New()
        End Sub

        ''' <summary>Excel's Application: the one of the process.</summary>
        Public Shared ReadOnly Property Application As Object
            Get
                Return Microsoft.Office.Interop.Excel.Application.Instance
            End Get
        End Property
    End Class
End Namespace

Namespace ExcelDna.Integration.CustomUI
    ''' <summary>The ribbon control handed to a callback.</summary>
    Public Interface IRibbonControl
        ReadOnly Property Id As String
        ReadOnly Property Tag As String
        ReadOnly Property Context As Object
    End Interface

    ''' <summary>Base of an add-in's ribbon: its CustomUI comes from the .dna file beside the add-in.</summary>
    Public MustInherit Class ExcelRibbon
        Public Overridable Function GetCustomUI(RibbonID As String) As String
            Dim dir As String = Path.GetDirectoryName(Me.GetType().Assembly.Location)
            For Each dna In Directory.GetFiles(dir, "*.dna")
                Dim doc As New XmlDocument()
                doc.Load(dna)
                For Each node As XmlNode In doc.DocumentElement.ChildNodes
                    If node.LocalName = "CustomUI" Then
                        For Each ui As XmlNode In node.ChildNodes
                            If ui.NodeType = XmlNodeType.Element Then Return ui.OuterXml
                        Next
                    End If
                Next
            Next
            Return Nothing
        End Function
    End Class
End Namespace
