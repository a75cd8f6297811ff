Imports System.Xml

''' <summary>
''' The DTM's functions document (GetFunctions) and the functions it starts: 1 serial line
''' settings ("SerialCommParameterize"), 2 station number, 4 TCP settings ("TcpParameterize").
''' Only the attributes set through SetFunctionAttribute are saved with the DTM: Init reads the
''' document afresh and InitAfterPreload puts the saved attributes back on it.
''' </summary>
<Serializable(), System.Runtime.InteropServices.ComVisible(False)> _
Friend Class DtmFunction
    Implements IDisposable

    <NonSerialized()> Private mCommMainImpl As CommMainImpl
    <NonSerialized()> Private mDocument As XmlDocument
    Private mAttributes As New Dictionary(Of String, FunctionAttribute)

    Friend Sub New(ByVal parent As CommMainImpl)
        mCommMainImpl = parent
    End Sub

    Friend WriteOnly Property CommMain() As CommMainImpl
        Set(ByVal value As CommMainImpl)
            mCommMainImpl = value
        End Set
    End Property

    Friend Sub Init()
        mDocument = New XmlDocument()
        mDocument.LoadXml(DocTemplate.ReadXmlTextFile(My.Resources.FunctionXmlTemplate))
    End Sub

    Friend Sub InitAfterPreload()
        For Each saved As KeyValuePair(Of String, FunctionAttribute) In mAttributes
            WriteAttribute(saved.Key, saved.Value)
        Next
    End Sub

    Friend Function GetXmlDocument() As String
        Return mDocument.OuterXml
    End Function

    ''' <summary>
    ''' The function element of this name, or of this function id; Nothing when there is none.
    ''' </summary>
    Private Function FindFunction(ByVal attributeName As String, ByVal value As String) As XmlElement
        For Each element As XmlElement In mDocument.GetElementsByTagName("Function", mDocument.DocumentElement.NamespaceURI)
            If element.GetAttribute(attributeName) = value Then Return element
        Next
        Return Nothing
    End Function

    Friend Function GetFunctionAttribute(ByVal name As String, ByRef attr As FunctionAttribute) As Boolean
        Dim element As XmlElement = FindFunction("name", name)
        If element Is Nothing Then Return False
        attr.Enabled = Byte.Parse(element.GetAttribute("enabled"))
        attr.Hidden = Byte.Parse(element.GetAttribute("hidden"))
        Return True
    End Function

    Friend Function SetFunctionAttribute(ByVal name As String, ByVal attr As FunctionAttribute) As Boolean
        If Not WriteAttribute(name, attr) Then Return False
        mAttributes(name) = attr
        Return True
    End Function

    Private Function WriteAttribute(ByVal name As String, ByVal attr As FunctionAttribute) As Boolean
        Dim element As XmlElement = FindFunction("name", name)
        If element Is Nothing Then Return False
        element.SetAttribute("enabled", attr.Enabled.ToString())
        element.SetAttribute("hidden", attr.Hidden.ToString())
        Return True
    End Function

    ''' <summary>
    ''' Starts an enabled function as the DTM's own application window. The windows are not
    ''' there yet, so no function starts.
    ''' </summary>
    Friend Function StartFunction(ByVal invokeId As String, ByVal functionId As Integer) As Boolean
        Return False
    End Function

    Friend Sub StopFunction(ByVal invokeId As String)
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
