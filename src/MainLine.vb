''' <summary>
''' Holds one LineData definition plus a growable array of LineData sub-definitions, and converts
''' the group to and from a MainLine XML element. The XmlDocument constructor reads a LineData child
''' and the items under SubDefinitions, giving each to LineData as its own freshly loaded document.
''' CreateXMLDocument rebuilds a new document from the current state on every GetXMLString or
''' GetXMLNode call. Clear and AllValuesSet pass through to the definition and to each
''' sub-definition.
''' </summary>
Public Class MainLine
    Dim _definition As LineData
    Dim _subDefinitions() As LineData
    Dim _xmlDoc As Xml.XmlDocument

    Public Sub New()
        _definition = New LineData
        ' Starts with a zero-length array rather than Nothing, so the loops in Clear, AllValuesSet
        ' and CreateXMLDocument run zero times instead of failing.
        ReDim _subDefinitions(-1)
    End Sub
    Public Sub New(ByVal Definition As LineData)
        _definition = Definition
        ReDim _subDefinitions(-1)
    End Sub
    Public Sub New(ByVal Definition As LineData, ByVal SubDefinitions() As LineData)
        _definition = Definition
        _subDefinitions = SubDefinitions
    End Sub
    Public Sub New(ByVal XMLDoc As Xml.XmlDocument)
        Dim xmlNode As Xml.XmlNode
        Dim xmlDoc2 As Xml.XmlDocument
        Dim item As Xml.XmlNode
        Dim xmlDoc3 As Xml.XmlDocument

        _xmlDoc = XMLDoc
        ReDim _subDefinitions(-1)
        ' LastChild is taken as the root element, which follows the declaration CreateXMLDocument
        ' writes; child elements other than LineData and SubDefinitions are ignored.
        For Each xmlNode In XMLDoc.LastChild.ChildNodes
            Select Case xmlNode.Name
                Case "LineData"
                    xmlDoc2 = New Xml.XmlDocument
                    ' Each child is reloaded into its own document so the LineData constructor
                    ' sees it as a complete document.
                    xmlDoc2.LoadXml(xmlNode.OuterXml)
                    _definition = New LineData(xmlDoc2)
                Case "SubDefinitions"
                    For Each item In xmlNode.ChildNodes
                        ' Grows the array by one per item: from length 0, ReDim (0) gives length 1
                        ' and the new entry goes to index 0.
                        ReDim Preserve _subDefinitions(_subDefinitions.Length)
                        xmlDoc3 = New Xml.XmlDocument
                        xmlDoc3.LoadXml(item.OuterXml)
                        _subDefinitions(_subDefinitions.Length - 1) = New LineData(xmlDoc3)
                    Next
            End Select
        Next
    End Sub
    Public Sub Clear()
        Dim i As Integer

        _definition.Clear()
        For i = 0 To _subDefinitions.Length - 1
            _subDefinitions(i).Clear()
        Next
    End Sub
    ReadOnly Property [AllValuesSet]()
        Get
            ' And, not AndAlso, evaluates every sub-definition; the result is True only when the
            ' definition and all sub-definitions are True.
            Dim result As Boolean = _definition.AllValuesSet

            For i As Integer = 0 To _subDefinitions.Length - 1
                ' Test if all the sub-definitions are OK
                result = result And _subDefinitions(i).AllValuesSet
            Next

            Return result
        End Get
    End Property
    Private Sub CreateXMLDocument()
        Dim xmlNode As Xml.XmlNode

        ' A new document is built on each call, so a node returned by GetXMLNode belongs to that
        ' document and callers must import it, as Ratio does.
        _xmlDoc = New Xml.XmlDocument

        ' Create XML declaration
        Dim xmldecl As Xml.XmlDeclaration = _xmlDoc.CreateXmlDeclaration("1.0", "utf-8", "")
        _xmlDoc.InsertBefore(xmldecl, _xmlDoc.DocumentElement)

        ' Create main element
        Dim e1 As Xml.XmlElement = _xmlDoc.CreateElement("MainLine")
        _xmlDoc.AppendChild(e1)

        ' Create Definition
        xmlNode = _xmlDoc.ImportNode(_definition.GetXMLNode, True)
        _xmlDoc("MainLine").AppendChild(xmlNode)

        ' Create SubDefinitions
        Dim e2 As Xml.XmlElement = _xmlDoc.CreateElement("SubDefinitions")
        _xmlDoc("MainLine").AppendChild(e2)

        For i As Integer = 0 To _subDefinitions.Length - 1
            xmlNode = _xmlDoc.ImportNode(_subDefinitions(i).GetXMLNode, True)
            _xmlDoc("MainLine").Item("SubDefinitions").AppendChild(xmlNode)
        Next
    End Sub
    Public Function GetXMLString() As String
        CreateXMLDocument()
        Return _xmlDoc("MainLine").OuterXml()
    End Function
    Public Function GetXMLNode() As Xml.XmlNode
        CreateXMLDocument()
        Return _xmlDoc("MainLine")
    End Function

    Public Property Definition() As LineData
        Get
            Return _definition
        End Get
        Set(ByVal value As LineData)
            _definition = value
        End Set
    End Property

    Property [SubDefinitions](ByVal [Index] As Integer) As LineData
        Get
            Return _subDefinitions([Index])
        End Get
        Set(ByVal value As LineData)
            _subDefinitions([Index]) = value
        End Set
    End Property
    Public Property SubDefinitions() As LineData()
        Get
            Return _subDefinitions
        End Get
        Set(ByVal value As LineData())
            _subDefinitions = value
        End Set
    End Property
    Public Sub AddSubDefinition(ByVal SubDefinition As LineData)
        If _subDefinitions IsNot Nothing Then
            ReDim Preserve _subDefinitions(_subDefinitions.Length)
            _subDefinitions(_subDefinitions.Length - 1) = SubDefinition
        Else
            ReDim _subDefinitions(0)
            _subDefinitions(0) = SubDefinition
        End If
    End Sub
    Public Sub DeleteSubDefinition(ByVal [Index] As Integer)
        If _subDefinitions IsNot Nothing Then
            ' Indexes at or past the end are ignored. Example: with three items, deleting index 1
            ' copies item 2 into slot 1, then ReDim (1) trims the length to 2.
            If Index < _subDefinitions.Length Then
                For i As Integer = Index To _subDefinitions.Length - 2
                    _subDefinitions(i) = _subDefinitions(i + 1)
                Next

                ReDim Preserve _subDefinitions(_subDefinitions.Length - 2)
            End If
        End If
    End Sub

End Class
