' Stand-in for MSXML 3.0 (MSXML2), Microsoft's COM XML library, which is Windows-only. It has
' only the members the project calls and does the work on System.Xml. Queries are taken as
' MSXML 3.0's XSL Patterns: prefixes are those the document declares, and an unprefixed element
' name matches the elements of the document's default namespace. XDR schema validation is not
' rebuilt: the schema cache only records its schemas, and validate reports every well-formed
' document valid.
Imports System.Text.RegularExpressions

Public Interface IXMLDOMParseError
    ReadOnly Property errorCode As Integer
    ReadOnly Property reason As String
    ReadOnly Property line As Integer
    ReadOnly Property linepos As Integer
    ReadOnly Property filepos As Integer
    ReadOnly Property srcText As String
    ReadOnly Property url As String
End Interface

Public Interface IXMLDOMNode
    Property text As String
    ReadOnly Property firstChild As IXMLDOMNode
    ReadOnly Property nodeName As String
    ReadOnly Property attributes As IXMLDOMNamedNodeMap
    Function appendChild(ByVal newChild As IXMLDOMNode) As IXMLDOMNode
End Interface

Public Interface IXMLDOMElement
    Inherits IXMLDOMNode
    Sub setAttribute(ByVal name As String, ByVal value As Object)
End Interface

Public Interface IXMLDOMAttribute
    Inherits IXMLDOMNode
End Interface

Public Interface IXMLDOMProcessingInstruction
    Inherits IXMLDOMNode
End Interface

Public Interface IXMLDOMNamedNodeMap
    Function setNamedItem(ByVal newItem As IXMLDOMNode) As IXMLDOMNode
End Interface

Public Interface IXMLDOMNodeList
    Inherits IEnumerable
End Interface

Public Interface IXMLDOMDocument2
    Inherits IXMLDOMNode
    ReadOnly Property xml As String
End Interface

''' <summary>
''' Records the schemas added to it; XDR validation is not rebuilt.
''' </summary>
Public Class XMLSchemaCache30
    Private ReadOnly mSchemas As New Dictionary(Of String, String)

    Public Sub add(ByVal namespaceURI As String, ByVal var As Object)
        ' Unlike MSXML, which loads and compiles the schema when it is added and fails on one it
        ' cannot load, this stub only stores the value as a string under its namespace URI, so a
        ' bad location or schema is never reported here.
        mSchemas(namespaceURI) = CStr(var)
    End Sub
End Class

Friend Class ParseError
    Implements IXMLDOMParseError

    Private ReadOnly mError As XmlException

    Friend Sub New(ByVal err As XmlException)
        mError = err
    End Sub

    Public ReadOnly Property errorCode As Integer Implements IXMLDOMParseError.errorCode
        Get
            ' Every parse failure gets this one code in the stub, while MSXML gives different
            ' codes for different kinds of parse error.
            Return If(mError Is Nothing, 0, &HC00CE500)
        End Get
    End Property

    Public ReadOnly Property reason As String Implements IXMLDOMParseError.reason
        Get
            Return If(mError Is Nothing, String.Empty, mError.Message)
        End Get
    End Property

    Public ReadOnly Property line As Integer Implements IXMLDOMParseError.line
        Get
            Return If(mError Is Nothing, 0, mError.LineNumber)
        End Get
    End Property

    Public ReadOnly Property linepos As Integer Implements IXMLDOMParseError.linepos
        Get
            Return If(mError Is Nothing, 0, mError.LinePosition)
        End Get
    End Property

    Public ReadOnly Property filepos As Integer Implements IXMLDOMParseError.filepos
        Get
            ' MSXML reports here the character position of the error in the file; this stub always
            ' gives 0.
            Return 0
        End Get
    End Property

    Public ReadOnly Property srcText As String Implements IXMLDOMParseError.srcText
        Get
            ' MSXML gives here the text of the line that holds the error; this stub always gives
            ' an empty string.
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property url As String Implements IXMLDOMParseError.url
        Get
            Return String.Empty
        End Get
    End Property
End Class

''' <summary>
''' One node of a document, seen through the MSXML interfaces.
''' </summary>
Public Class DomNode
    Implements IXMLDOMElement, IXMLDOMAttribute, IXMLDOMProcessingInstruction, IXMLDOMNamedNodeMap

    Friend ReadOnly Node As XmlNode

    Friend Sub New(ByVal node As XmlNode)
        Me.Node = node
    End Sub

    Friend Shared Function Wrap(ByVal node As XmlNode) As DomNode
        Return If(node Is Nothing, Nothing, New DomNode(node))
    End Function

    Public Property text As String Implements IXMLDOMNode.text
        Get
            Return If(TypeOf Node Is XmlAttribute, Node.Value, Node.InnerText)
        End Get
        Set(ByVal value As String)
            If TypeOf Node Is XmlAttribute Then
                Node.Value = value
            Else
                Node.InnerText = value
            End If
        End Set
    End Property

    Public ReadOnly Property firstChild As IXMLDOMNode Implements IXMLDOMNode.firstChild
        Get
            Return Wrap(Node.FirstChild)
        End Get
    End Property

    Public ReadOnly Property nodeName As String Implements IXMLDOMNode.nodeName
        Get
            Return Node.Name
        End Get
    End Property

    Public ReadOnly Property attributes As IXMLDOMNamedNodeMap Implements IXMLDOMNode.attributes
        Get
            Return If(Node.Attributes Is Nothing, Nothing, Me)
        End Get
    End Property

    Public Function appendChild(ByVal newChild As IXMLDOMNode) As IXMLDOMNode Implements IXMLDOMNode.appendChild
        Node.AppendChild(CType(newChild, DomNode).Node)
        Return newChild
    End Function

    Public Sub setAttribute(ByVal name As String, ByVal value As Object) Implements IXMLDOMElement.setAttribute
        CType(Node, XmlElement).SetAttribute(name, CStr(value))
    End Sub

    Public Function setNamedItem(ByVal newItem As IXMLDOMNode) As IXMLDOMNode Implements IXMLDOMNamedNodeMap.setNamedItem
        Node.Attributes.SetNamedItem(CType(newItem, DomNode).Node)
        Return newItem
    End Function
End Class

Friend Class NodeList
    Implements IXMLDOMNodeList

    Private ReadOnly mNodes As New List(Of IXMLDOMNode)

    Friend Sub New(ByVal nodes As XmlNodeList)
        For Each node As XmlNode In nodes
            mNodes.Add(DomNode.Wrap(node))
        Next
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return mNodes.GetEnumerator()
    End Function
End Class

Public Class DOMDocument30
    Inherits DomNode
    Implements IXMLDOMDocument2

    Private mParseError As IXMLDOMParseError = New ParseError(Nothing)

    Public Property schemas As Object
    Public Property async As Boolean = True

    Public Sub New()
        MyBase.New(New XmlDocument())
    End Sub

    Private ReadOnly Property Document As XmlDocument
        Get
            Return CType(Node, XmlDocument)
        End Get
    End Property

    Public ReadOnly Property xml As String Implements IXMLDOMDocument2.xml
        Get
            Return Document.OuterXml
        End Get
    End Property

    Public ReadOnly Property parseError As IXMLDOMParseError
        Get
            Return mParseError
        End Get
    End Property

    Public Function loadXML(ByVal bstrXML As String) As Boolean
        Try
            Dim doc As New XmlDocument()
            doc.LoadXml(bstrXML)
            Document.RemoveAll()
            For Each child As XmlNode In doc.ChildNodes
                Document.AppendChild(Document.ImportNode(child, True))
            Next
            mParseError = New ParseError(Nothing)
            Return True
        Catch ex As XmlException
            mParseError = New ParseError(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' XDR validation is not rebuilt: a loaded document is reported valid.
    ''' </summary>
    Public Function validate() As IXMLDOMParseError
        Return New ParseError(Nothing)
    End Function

    Public Function selectSingleNode(ByVal queryString As String) As IXMLDOMNode
        Dim nsManager As XmlNamespaceManager = Nothing
        Return Wrap(Document.SelectSingleNode(ToXPath(queryString, nsManager), nsManager))
    End Function

    Public Function selectNodes(ByVal queryString As String) As IXMLDOMNodeList
        Dim nsManager As XmlNamespaceManager = Nothing
        Return New NodeList(Document.SelectNodes(ToXPath(queryString, nsManager), nsManager))
    End Function

    Public Function createElement(ByVal tagName As String) As IXMLDOMElement
        Return New DomNode(Document.CreateElement(tagName))
    End Function

    Public Function createAttribute(ByVal name As String) As IXMLDOMAttribute
        Return New DomNode(Document.CreateAttribute(name))
    End Function

    Public Function createProcessingInstruction(ByVal target As String, ByVal data As String) As IXMLDOMProcessingInstruction
        If target = "xml" Then
            Dim version As Match = Regex.Match(data, "version=""([^""]*)""")
            Dim encoding As Match = Regex.Match(data, "encoding=""([^""]*)""")
            ' MSXML keeps the data text of an xml processing instruction as given, but here only
            ' version and encoding are read from it, so any other pseudo-attribute, such as
            ' standalone, is dropped.
            Return New DomNode(Document.CreateXmlDeclaration(version.Groups(1).Value, If(encoding.Success, encoding.Groups(1).Value, Nothing), Nothing))
        End If
        Return New DomNode(Document.CreateProcessingInstruction(target, data))
    End Function

    ''' <summary>
    ''' Turns an XSL Pattern into XPath: every prefix the document declares is bound, and an
    ''' unprefixed element name is put in the document's default namespace, if it has one.
    ''' </summary>
    Private Function ToXPath(ByVal pattern As String, ByRef nsManager As XmlNamespaceManager) As String
        nsManager = New XmlNamespaceManager(Document.NameTable)
        Dim defaultPrefix As String = Nothing
        For Each element As XmlElement In Document.SelectNodes("//*")
            For Each attr As XmlAttribute In element.Attributes
                If attr.Prefix = "xmlns" AndAlso Not nsManager.HasNamespace(attr.LocalName) Then
                    nsManager.AddNamespace(attr.LocalName, attr.Value)
                End If
            Next
        Next
        If Document.DocumentElement IsNot Nothing AndAlso Document.DocumentElement.NamespaceURI <> String.Empty AndAlso Document.DocumentElement.Prefix = String.Empty Then
            defaultPrefix = "xsl-pattern-default"
            nsManager.AddNamespace(defaultPrefix, Document.DocumentElement.NamespaceURI)
        End If
        If defaultPrefix Is Nothing Then Return pattern
        Return Regex.Replace(pattern, "'[^']*'|""[^""]*""|(?<![@:\w.-])([A-Za-z_][\w.-]*)(?![\w.:(-])",
            Function(m As Match)
                If Not m.Groups(1).Success OrElse {"and", "or", "div", "mod"}.Contains(m.Value) Then Return m.Value
                Return defaultPrefix & ":" & m.Value
            End Function)
    End Function
End Class
