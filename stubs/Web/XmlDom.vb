' Stand-in for MSXML2.DOMDocument, handing on to System.Xml: loading, XPath selection and the node members that the code reads.
Imports System.Runtime.InteropServices
Imports System.Xml

Namespace MSXML2
    <ComVisible(True), ProgId("MSXML2.DOMDocument")>
    Public Class DOMDocument
        Private moDocument As New XmlDocument()
        ''' <summary>
        ''' These are never read: loading neither validates against a DTD nor resolves externals,
        ''' whatever they hold, unlike MSXML with them set.
        ''' </summary>
        Public Property async As Boolean = True
        Public Property validateOnParse As Boolean = True
        Public Property resolveExternals As Boolean = True
        Public ReadOnly Property parseError As New ParseError

        ''' <summary>False, with the reason in parseError, when the text is no well-formed XML.</summary>
        Public Function loadXML(bstrXML As String) As Boolean
            Try
                moDocument = New XmlDocument() With {.XmlResolver = Nothing}
                moDocument.LoadXml(bstrXML)
                parseError.reason = ""
                Return True
            Catch loError As XmlException
                parseError.reason = loError.Message
                Return False
            End Try
        End Function
        ''' <summary>XPath is the only selection language here.</summary>
        Public Sub setProperty(name As String, value As Object)
        End Sub
        ''' <summary>
        ''' Gives a .NET List, so callers use Count and a zero-based indexer, not MSXML's length and
        ''' item.
        ''' </summary>
        Public Function selectNodes(queryString As String) As List(Of DomNode)
            Return moDocument.SelectNodes(queryString).Cast(Of XmlNode)().Select(Function(n) New DomNode(n)).ToList()
        End Function
        Public ReadOnly Property xml As String
            Get
                Return moDocument.OuterXml
            End Get
        End Property
    End Class

    Public Class ParseError
        Public Property reason As String = ""
    End Class

    Public Class DomNode
        Private ReadOnly moNode As XmlNode
        Friend Sub New(loNode As XmlNode)
            moNode = loNode
        End Sub
        ''' <summary>The name without its prefix; empty for text.</summary>
        Public ReadOnly Property baseName As String
            Get
                Return If(moNode.NodeType = XmlNodeType.Element Or moNode.NodeType = XmlNodeType.Attribute, moNode.LocalName, "")
            End Get
        End Property
        Public ReadOnly Property text As String
            Get
                Return moNode.InnerText
            End Get
        End Property
        Public ReadOnly Property xml As String
            Get
                Return moNode.OuterXml
            End Get
        End Property
        Public ReadOnly Property childNodes As List(Of DomNode)
            Get
                Return moNode.ChildNodes.Cast(Of XmlNode)().Select(Function(n) New DomNode(n)).ToList()
            End Get
        End Property
    End Class
End Namespace
