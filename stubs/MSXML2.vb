' Stand-in for MSXML 6's DOM (the COM server MSXML2.DOMDocument that the add-in reaches through
' CreateObject): it is not served here. System.Xml parses and keeps the tree; these classes give
' it MSXML's face: nodes with childNodes, attributes, baseName, xml, text, parentNode, lastChild.
' As MSXML with preserveWhiteSpace False, whitespace-only text is no child node (it only joins
' text pieces in .text); other text, CDATA, comments and processing instructions are. Only the members the add-in calls.
Imports System.IO
Imports System.Text
Imports System.Xml

Namespace MSXML2

    ''' <summary>The document: load options, Load and documentElement.</summary>
    Public Class DOMDocument
        Private doc As XmlDocument

        ''' <summary>Loading is always synchronous here; the flag is kept as set.</summary>
        Public Property [async] As Boolean = True
        ''' <summary>True validates the document against its DTD while parsing.</summary>
        Public Property validateOnParse As Boolean = True
        ''' <summary>True lets external entities and the DTD be fetched.</summary>
        Public Property resolveExternals As Boolean = False

        ''' <summary>Parses the file; False (and no document) when it can't be read or parsed, as MSXML.</summary>
        Public Function Load(xmlSource As Object) As Boolean
            doc = Nothing
            Dim path As String = CStr(xmlSource).Replace("\", "/")
            Dim settings As New XmlReaderSettings()
            settings.IgnoreWhitespace = False
            settings.DtdProcessing = DtdProcessing.Parse
            Dim resolver As XmlResolver = If(resolveExternals, New XmlUrlResolver(), Nothing)
            settings.XmlResolver = resolver
            If validateOnParse Then settings.ValidationType = ValidationType.DTD
            Try
                Dim d As New XmlDocument()
                d.PreserveWhitespace = True
                d.XmlResolver = resolver
                Using reader = XmlReader.Create(path, settings)
                    d.Load(reader)
                End Using
                doc = d
                Return True
            Catch ex As Exception When TypeOf ex Is XmlException OrElse TypeOf ex Is IOException OrElse
                                      TypeOf ex Is UnauthorizedAccessException OrElse
                                      TypeOf ex Is Schema.XmlSchemaException
                Return False
            End Try
        End Function

        ''' <summary>The root element; Nothing before a successful Load.</summary>
        Public ReadOnly Property DocumentElement As IXMLDOMNode
            Get
                If doc Is Nothing OrElse doc.DocumentElement Is Nothing Then Return Nothing
                Return IXMLDOMNode.Wrap(doc.DocumentElement)
            End Get
        End Property
    End Class

    ''' <summary>A node of the tree (element, text, comment …).</summary>
    Public Class IXMLDOMNode
        Friend ReadOnly Node As XmlNode

        Friend Sub New(node As XmlNode)
            Me.Node = node
        End Sub

        Friend Shared Function Wrap(node As XmlNode) As IXMLDOMNode
            If node Is Nothing Then Return Nothing
            If TypeOf node Is XmlAttribute Then Return New IXMLDOMAttribute(DirectCast(node, XmlAttribute))
            Return New IXMLDOMNode(node)
        End Function

        ''' <summary>The children MSXML keeps: all but whitespace-only text outside xml:space="preserve".</summary>
        Friend Shared Function Children(n As XmlNode) As List(Of XmlNode)
            Return n.ChildNodes.Cast(Of XmlNode)().Where(Function(c) c.NodeType <> XmlNodeType.Whitespace).ToList()
        End Function

        Public ReadOnly Property ChildNodes As IXMLDOMNodeList
            Get
                Return New IXMLDOMNodeList(Children(Node))
            End Get
        End Property

        ''' <summary>An element's attributes in document order (xmlns declarations included); Nothing for other nodes.</summary>
        Public ReadOnly Property Attributes As IXMLDOMNamedNodeMap
            Get
                If Node.Attributes Is Nothing Then Return Nothing
                Return New IXMLDOMNamedNodeMap(Node.Attributes)
            End Get
        End Property

        ''' <summary>The name without its prefix; "" for text, comments and the like.</summary>
        Public ReadOnly Property BaseName As String
            Get
                Select Case Node.NodeType
                    Case XmlNodeType.Element, XmlNodeType.Attribute, XmlNodeType.ProcessingInstruction,
                         XmlNodeType.EntityReference
                        Return Node.LocalName
                    Case Else
                        Return ""
                End Select
            End Get
        End Property

        Public ReadOnly Property ParentNode As IXMLDOMNode
            Get
                Return Wrap(Node.ParentNode)
            End Get
        End Property

        Public ReadOnly Property LastChild As IXMLDOMNode
            Get
                Return Wrap(Children(Node).LastOrDefault())
            End Get
        End Property

        ''' <summary>
        ''' The text content: an attribute's value, or the text of the node and its descendants,
        ''' trimmed, with the whitespace where two pieces meet (whitespace-only text included)
        ''' made one space, as MSXML gives it when whitespace is not preserved.
        ''' </summary>
        Public ReadOnly Property text As String
            Get
                Select Case Node.NodeType
                    Case XmlNodeType.Attribute, XmlNodeType.Comment, XmlNodeType.ProcessingInstruction
                        Return Node.Value
                    Case Else
                        Dim sb As New StringBuilder()
                        CollectText(Node, sb)
                        Return sb.ToString().Trim()
                End Select
            End Get
        End Property

        Private Shared Sub CollectText(n As XmlNode, sb As StringBuilder)
            Select Case n.NodeType
                Case XmlNodeType.Text, XmlNodeType.CDATA, XmlNodeType.Whitespace, XmlNodeType.SignificantWhitespace
                    Dim piece As String = n.Value
                    If sb.Length > 0 AndAlso piece.Length > 0 AndAlso
                       (Char.IsWhiteSpace(sb(sb.Length - 1)) OrElse Char.IsWhiteSpace(piece(0))) Then
                        Dim keep As Integer = sb.Length
                        While keep > 0 AndAlso Char.IsWhiteSpace(sb(keep - 1))
                            keep -= 1
                        End While
                        sb.Length = keep
                        sb.Append(" ").Append(piece.TrimStart())
                    Else
                        sb.Append(piece)
                    End If
                Case XmlNodeType.Element, XmlNodeType.EntityReference, XmlNodeType.Document
                    For Each child As XmlNode In n.ChildNodes
                        CollectText(child, sb)
                    Next
            End Select
        End Sub

        ''' <summary>The node's markup as MSXML writes it: attributes double-quoted, in source order.</summary>
        Public ReadOnly Property XML As String
            Get
                Dim sb As New StringBuilder()
                WriteMarkup(Node, sb)
                Return sb.ToString()
            End Get
        End Property

        Private Shared Sub WriteMarkup(n As XmlNode, sb As StringBuilder)
            Select Case n.NodeType
                Case XmlNodeType.Element
                    sb.Append("<").Append(n.Name)
                    For Each a As XmlAttribute In n.Attributes
                        sb.Append(" ").Append(a.Name).Append("=""").Append(Escape(a.Value, True)).Append("""")
                    Next
                    Dim kids As List(Of XmlNode) = Children(n)
                    If kids.Count > 0 Then
                        sb.Append(">")
                        For Each child As XmlNode In kids
                            WriteMarkup(child, sb)
                        Next
                        sb.Append("</").Append(n.Name).Append(">")
                    Else
                        sb.Append("/>")
                    End If
                Case XmlNodeType.Attribute
                    sb.Append(n.Name).Append("=""").Append(Escape(n.Value, True)).Append("""")
                Case XmlNodeType.Text, XmlNodeType.SignificantWhitespace
                    sb.Append(Escape(n.Value, False))
                Case XmlNodeType.CDATA
                    sb.Append("<![CDATA[").Append(n.Value).Append("]]>")
                Case XmlNodeType.Comment
                    sb.Append("<!--").Append(n.Value).Append("-->")
                Case XmlNodeType.ProcessingInstruction, XmlNodeType.XmlDeclaration
                    sb.Append("<?").Append(n.Name).Append(" ").Append(n.Value).Append("?>")
                Case XmlNodeType.Document, XmlNodeType.DocumentFragment, XmlNodeType.EntityReference
                    For Each child As XmlNode In Children(n)
                        WriteMarkup(child, sb)
                    Next
            End Select
        End Sub

        Private Shared Function Escape(s As String, inAttribute As Boolean) As String
            s = s.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
            If inAttribute Then s = s.Replace("""", "&quot;")
            Return s
        End Function
    End Class

    ''' <summary>An attribute node: its value.</summary>
    Public Class IXMLDOMAttribute
        Inherits IXMLDOMNode

        Friend Sub New(attribute As XmlAttribute)
            MyBase.New(attribute)
        End Sub

        Public ReadOnly Property Value As String
            Get
                Return Node.Value
            End Get
        End Property
    End Class

    ''' <summary>A node's children: length, item(i) (Nothing when out of range) and For Each.</summary>
    Public Class IXMLDOMNodeList
        Implements IEnumerable

        Private ReadOnly nodes As List(Of XmlNode)

        Friend Sub New(nodes As List(Of XmlNode))
            Me.nodes = nodes
        End Sub

        Public ReadOnly Property Length As Integer
            Get
                Return nodes.Count
            End Get
        End Property

        Public Function Item(index As Integer) As IXMLDOMNode
            If index < 0 OrElse index >= nodes.Count Then Return Nothing
            Return IXMLDOMNode.Wrap(nodes(index))
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return nodes.Select(Function(n) IXMLDOMNode.Wrap(n)).ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>An element's attributes: item(i) in document order (Nothing when out of range).</summary>
    Public Class IXMLDOMNamedNodeMap
        Private ReadOnly attributes As XmlAttributeCollection

        Friend Sub New(attributes As XmlAttributeCollection)
            Me.attributes = attributes
        End Sub

        Public Function Item(index As Integer) As IXMLDOMNode
            If index < 0 OrElse index >= attributes.Count Then Return Nothing
            Return IXMLDOMNode.Wrap(attributes(index))
        End Function
    End Class
End Namespace
