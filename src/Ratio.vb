''' <summary>
''' Holds a description and an ordered, growable array of MainLine objects, and converts them to and
''' from a Ratio XML element. The XmlDocument constructor reads the Description text and builds each
''' MainLine from its own reloaded document; CreateXMLDocument does the reverse on every
''' GetXMLString or GetXMLNode call, importing each MainLine's freshly built node. Clear and
''' AllValuesSet pass through to every main line.
''' </summary>
Public Class Ratio
    Dim _description As String
    Dim _data() As MainLine
    Dim _xmlDoc As Xml.XmlDocument

    Public Sub New(ByVal Description As String, ByVal Data() As MainLine)
        _description = Description
        _data = Data
    End Sub
    Public Sub New(ByVal Description As String)
        _description = Description
        ' An empty array, not Nothing, lets Clear, AllValuesSet, AddData and CreateXMLDocument
        ' work before any data is added.
        ReDim _data(-1)
    End Sub
    Public Sub New()
        _description = ""
        ReDim _data(-1)
    End Sub
    Public Sub New(ByVal XMLDoc As Xml.XmlDocument)
        Dim xmlNode As Xml.XmlNode
        Dim item As Xml.XmlNode
        Dim xmlDoc2 As Xml.XmlDocument

        _xmlDoc = XMLDoc
        ReDim _data(-1)
        For Each xmlNode In XMLDoc.LastChild.ChildNodes
            Select Case xmlNode.Name
                Case "Description"
                    _description = xmlNode.InnerText
                Case "Data"
                    For Each item In xmlNode.ChildNodes
                        ReDim Preserve _data(_data.Length)
                        xmlDoc2 = New Xml.XmlDocument
                        ' Reloaded as a standalone document because the MainLine constructor finds
                        ' its root through LastChild.
                        xmlDoc2.LoadXml(item.OuterXml)
                        _data(_data.Length - 1) = New MainLine(xmlDoc2)
                    Next
            End Select
        Next
    End Sub
    Public Sub Clear()
        Dim i As Integer

        For i = 0 To _data.Length - 1
            _data(i).Clear()
        Next
    End Sub
    ReadOnly Property [AllValuesSet]()
        Get
            ' Starts at True, so a Ratio with no main lines counts as fully set; And evaluates
            ' every main line even after a False.
            Dim result As Boolean = True

            For i As Integer = 0 To _data.Length - 1
                ' Test if all the main lines are OK
                result = result And _data(i).AllValuesSet
            Next

            Return result
        End Get
    End Property
    Private Sub CreateXMLDocument()
        Dim xmlNode As Xml.XmlNode

        _xmlDoc = New Xml.XmlDocument

        ' Create XML declaration
        Dim xmldecl As Xml.XmlDeclaration = _xmlDoc.CreateXmlDeclaration("1.0", "utf-8", "")
        _xmlDoc.InsertBefore(xmldecl, _xmlDoc.DocumentElement)

        ' Create main element
        Dim e1 As Xml.XmlElement = _xmlDoc.CreateElement("Ratio")
        _xmlDoc.AppendChild(e1)

        ' Create some elements
        xmlNode = _xmlDoc.CreateElement("Description")
        _xmlDoc("Ratio").AppendChild(xmlNode)

        ' Now add the data
        _xmlDoc("Ratio").Item("Description").InnerText = _description

        ' The Data element is left out when there are no main lines, and the XML constructor then
        ' leaves _data empty; Nothing entries are skipped and not written.
        If _data.Length > 0 Then
            Dim e2 As Xml.XmlElement = _xmlDoc.CreateElement("Data")
            _xmlDoc("Ratio").AppendChild(e2)

            ' Add the main lines
            For i As Integer = 0 To _data.Length - 1
                If _data(i) IsNot Nothing Then
                    ' ImportNode copies the node out of the document the MainLine just built into
                    ' this one.
                    xmlNode = _xmlDoc.ImportNode(_data(i).GetXMLNode, True)
                    _xmlDoc("Ratio").Item("Data").AppendChild(xmlNode)
                End If
            Next
        End If
    End Sub
    Public Function GetXMLString() As String
        CreateXMLDocument()
        Return _xmlDoc("Ratio").OuterXml
    End Function
    Public Function GetXMLNode() As Xml.XmlNode
        CreateXMLDocument()
        Return _xmlDoc("Ratio")
    End Function

    Public Property [Description]() As String
        Get
            Return _description
        End Get
        Set(ByVal value As String)
            _description = value
        End Set
    End Property

    Public Sub AddData(ByVal Data As MainLine)
        ' Grows by one and stores the new item at the new last index.
        ReDim Preserve _data(_data.Length)
        _data(_data.Length - 1) = Data
    End Sub
    Public Sub DeleteData(ByVal [Index] As Integer)
        ' Shifts later items down one place and drops the last slot; deleting index 0 of two items
        ' leaves the former item 1 alone at index 0.
        For i As Integer = Index To _data.Length - 2
            _data(i) = _data(i + 1)
        Next
        ReDim Preserve _data(_data.Length - 2)
    End Sub
    Property [Data](ByVal [Index] As Integer) As MainLine
        Get
            Return _data([Index])
        End Get
        Set(ByVal value As MainLine)
            _data([Index]) = value
        End Set
    End Property
    Public Property [Data]() As MainLine()
        Get
            Return _data
        End Get
        Set(ByVal value As MainLine())
            _data = value
        End Set
    End Property

End Class
