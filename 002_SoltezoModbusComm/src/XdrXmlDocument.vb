' Wraps one MSXML 3.0 DOM document tied to a schema cache built from a table of prefix and
' schema-file rows. The constructor registers the schemas and switches to synchronous loading.
' After that, either LoadXmlDoc fills the document from a string and validates it, or
' AppendChildElement with an empty path builds a root element carrying the matching namespace
' declarations. The XPath getters and the setter then read or change node text in that document.
' Load and validation errors are written through SharedResource.TraceEvent rather than thrown.
Imports System.Xml
Imports System.Text
Imports System.Runtime.InteropServices

<ComVisible(False)>
Friend Class XdrXmlDocument
    Private xmlObj As MSXML2.DOMDocument30

    Private mSchemaPath As String = String.Empty
    ''' <summary>
    ''' Column 0 holds a namespace prefix, where empty means the default namespace. Column 1 holds a
    ''' schema file name, used both as the x-schema: namespace and as the file under mSchemaPath.
    ''' </summary>
    Private mSchemas As String(,)

    Friend ReadOnly Property XmlObject() As MSXML2.DOMDocument30
        Get
            Return xmlObj
        End Get
    End Property

    ''' <summary>
    ''' schemaPath is joined to each file name by plain concatenation, so it needs its trailing
    ''' separator. Setting async to False makes loadXML return only after parsing, so its result and
    ''' parseError can be checked immediately.
    ''' </summary>
    Friend Sub New(ByVal schemas As String(,), ByVal schemaPath As String)
        mSchemas = schemas
        mSchemaPath = schemaPath

        'Set the DOMDocument to the SchemaCache
        Dim xSchemas As New MSXML2.XMLSchemaCache30()

        Dim nLen As Integer = schemas.GetLength(0)
        Dim idx As Integer
        For idx = 0 To nLen - 1
            xSchemas.add("x-schema:" & schemas(idx, 1), mSchemaPath & schemas(idx, 1))
        Next

        ' Create the DOMDocument object to load
        xmlObj = New MSXML2.DOMDocument30()

        'XMLSchemaCache を読み込み
        xmlObj.schemas = xSchemas

        'XML を読み込み
        xmlObj.async = False

    End Sub

    ''' <summary>
    ''' Collects code, reason, line, column, file offset, source text and URL into one message,
    ''' logged at Information level; callers then return False.
    ''' </summary>
    Private Sub CheckParseError(ByVal pError As MSXML2.IXMLDOMParseError)
        With pError
            Dim errMsg As String = "次の XML ドキュメントの読み込みに失敗しました" & _
                  " :次のエラーが原因です :" & _
                  vbCrLf & "エラー # : " & .errorCode & ": " & pError.reason & _
                  "行 #: " & .line & _
                  vbCrLf & "行位置 : " & .linepos & _
                  vbCrLf & "ファイル内の位置 : " & .filepos & _
                  vbCrLf & "ソース テキスト : " & .srcText & _
                  vbCrLf & "ドキュメント URL : " & .url
            ' Show the error
            SharedResource.TraceEvent(TraceEventType.Information, 0, errMsg)
        End With
    End Sub

    ''' <summary>
    ''' Checks the string in two stages: loadXML catches malformed XML, then validate checks it
    ''' against the schema cache. Any exception is logged at Error level, and every failure path
    ''' returns False.
    ''' </summary>
    Friend Function LoadXmlDoc(ByVal xmldoc As String) As Boolean
        Dim flg As Boolean
        Dim parseError As MSXML2.IXMLDOMParseError

        Try
            flg = xmlObj.loadXML(xmldoc)

            If Not flg Then
                parseError = xmlObj.parseError
                CheckParseError(parseError)
                Return False
            End If

            '妥当性検証する
            parseError = xmlObj.validate()

            ' validate always returns a parse-error object; an errorCode of 0 means the document
            ' passed.
            If parseError.errorCode <> 0 Then
                CheckParseError(parseError)
                Return False
            End If

            Return True

        Catch
            SharedResource.TraceEvent(TraceEventType.Error, 0, "   Xml document load error." & Err.Description)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns "" both when nothing matches and when the match has empty text, so callers cannot
    ''' tell the two apart.
    ''' </summary>
    Friend Function GetAttributeValue(ByVal xPath As String) As String
        Dim s As String = ""
        Dim node As MSXML2.IXMLDOMNode

        node = xmlObj.selectSingleNode(xPath)

        If node IsNot Nothing Then
            s = node.text
        End If

        Return s
    End Function

    ''' <summary>
    ''' Collects the text of every match in document order; no match yields an empty array.
    ''' </summary>
    Friend Function GetAttributesValue(ByVal xPath As String) As String()
        Dim nodeList As MSXML2.IXMLDOMNodeList
        Dim al As New ArrayList()

        nodeList = xmlObj.selectNodes(xPath)


        For Each node As MSXML2.IXMLDOMNode In nodeList
            al.Add(node.text)
        Next

        Return al.ToArray(GetType(String))
    End Function

    ''' <summary>
    ''' If no node matches or the text is under two characters, the initial one-element zero array
    ''' is returned. An odd last character is dropped, so "A5B" gives only &amp;HA5, and non-hex
    ''' text makes Byte.Parse throw.
    ''' </summary>
    Friend Function GetXmlAttrValueByte(ByVal xPath As String) As Byte()
        Dim s As Byte() = New Byte(0) {}
        Dim node As MSXML2.IXMLDOMNode
        Dim i As Integer

        node = xmlObj.selectSingleNode(xPath)

        If node IsNot Nothing Then
            ' Two hex characters make one byte: "A55A" gives {&HA5, &H5A}.
            For i = 0 To node.text.Length \ 2 - 1
                ' The array grows by one element per pair, overwriting the initial placeholder on
                ' the first pass.
                Array.Resize(s, i + 1)
                s(i) = Byte.Parse(node.text.Substring(i * 2, 2), Globalization.NumberStyles.HexNumber)
            Next
        End If

        Return s

    End Function

    ''' <summary>
    ''' firstChild can be a text node, in which case the DOM name "#text" is returned instead of an
    ''' element tag.
    ''' </summary>
    Friend Function GetXmlChildTagName(ByVal xPath As String) As String
        Dim node As MSXML2.IXMLDOMNode = _
            xmlObj.selectSingleNode(xPath)
        Dim s As String
        If node IsNot Nothing Then node = node.firstChild

        If node Is Nothing Then
            s = ""
        Else
            Return node.nodeName
        End If

        Return s
    End Function

    ''' <summary>
    ''' Only replaces the text of an existing node and returns False when the path matches nothing;
    ''' no node is created.
    ''' </summary>
    Friend Function SetXmlAttrValue(ByVal xPath As String, ByVal value As String) As Boolean
        Dim node As MSXML2.IXMLDOMNode
        Dim flg As Boolean = False

        node = xmlObj.selectSingleNode(xPath)

        If node IsNot Nothing Then
            node.text = value
            flg = True
        End If

        Return flg
    End Function

    ''' <summary>
    ''' With an empty path, a processing instruction and the new element are appended at document
    ''' level, and the element gets one xmlns declaration per schema row. Otherwise the element is
    ''' added under the first node matching xPath, or False is returned if none exists.
    ''' </summary>
    Friend Function AppendChildElement(ByVal xPath As String, _
       ByVal name As String, ByVal attrList As IDictionary(Of String, String)) As Boolean

        Dim tmpElement As MSXML2.IXMLDOMElement = _
                      xmlObj.createElement(name)
        Dim tmpNode As MSXML2.IXMLDOMNode

        '親がNULLの場合はシステムタグ
        If String.IsNullOrEmpty(xPath) Then
            Dim pi As MSXML2.IXMLDOMProcessingInstruction = _
                                xmlObj.createProcessingInstruction("xml", _
                                 "version=""1.0"" encoding=""utf-16""")

            xmlObj.appendChild(pi)

            For idx As Integer = 0 To mSchemas.GetLength(0) - 1
                Dim xmlnsStr As String = "xmlns"
                If Not String.IsNullOrEmpty(mSchemas(idx, 0)) Then
                    xmlnsStr &= ":" & mSchemas(idx, 0)
                End If
                tmpElement.setAttribute(xmlnsStr, "x-schema:" & mSchemas(idx, 1))
            Next

            tmpNode = xmlObj.appendChild(tmpElement)
        Else
            Dim targetNode As MSXML2.IXMLDOMNode = _
                              xmlObj.selectSingleNode(xPath)
            If targetNode Is Nothing Then Return False
            tmpNode = targetNode.appendChild(tmpElement)
        End If

        ' Add attributes to the new element
        Dim key As String
        ' attrList must not be Nothing; an empty dictionary adds no attributes.
        For Each key In attrList.Keys
            ' Create the attribute
            Dim xmlnsAttr As MSXML2.IXMLDOMAttribute = xmlObj.createAttribute(key)
            xmlnsAttr.text = attrList(key)

            ' Set the attribute on the new element
            tmpNode.attributes.setNamedItem(xmlnsAttr)
        Next

        Return True

    End Function

End Class
