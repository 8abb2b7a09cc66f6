''' <summary>
''' One report line: a description and the value entered for it, stored as a LineData XML element.
''' </summary>
Public Class LineData
    Dim _description As String
    Dim _value As String
    Dim _xmlDoc As Xml.XmlDocument

    Public Sub New()
        _description = ""
        _value = ""
    End Sub
    Public Sub New(ByVal XMLDoc As Xml.XmlDocument)
        Dim xmlNode As Xml.XmlNode

        _xmlDoc = XMLDoc
        ' Only the Description and Value children of the last child are read.
        For Each xmlNode In XMLDoc.LastChild.ChildNodes
            Select Case xmlNode.Name
                Case "Description"
                    _description = xmlNode.InnerText
                Case "Value"
                    _value = xmlNode.InnerText
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Clears the value for the next client. The description stays.
    ''' </summary>
    Public Sub Clear()
        _value = ""
    End Sub
    ''' <summary>
    ''' True when the value is set, that is not empty.
    ''' </summary>
    ReadOnly Property [AllValuesSet]()
        Get
            Return _value <> ""
        End Get
    End Property
    ''' <summary>
    ''' Rebuilds the cached document on every call.
    ''' </summary>
    Private Sub CreateXMLDocument()
        Dim xmlNode As Xml.XmlNode

        _xmlDoc = New Xml.XmlDocument

        ' Create XML declaration
        Dim xmldecl As Xml.XmlDeclaration = _xmlDoc.CreateXmlDeclaration("1.0", "utf-8", "")
        _xmlDoc.InsertBefore(xmldecl, _xmlDoc.DocumentElement)

        ' Create main element
        Dim e1 As Xml.XmlElement = _xmlDoc.CreateElement("LineData")
        _xmlDoc.AppendChild(e1)

        ' Create some elements
        xmlNode = _xmlDoc.CreateElement("Description")
        _xmlDoc("LineData").AppendChild(xmlNode)
        xmlNode = _xmlDoc.CreateElement("Value")
        _xmlDoc("LineData").AppendChild(xmlNode)

        ' Now add the data
        _xmlDoc("LineData").Item("Description").InnerText = _description
        _xmlDoc("LineData").Item("Value").InnerText = _value
    End Sub
    Public Function GetXMLNode() As Xml.XmlNode
        CreateXMLDocument()
        Return _xmlDoc("LineData")
    End Function

End Class
