' Holds the report header fields (title, logo path, client, farm and year names, notes, dot
' colour) and two lists of Ratio objects, and reads or writes them as a ReportData XML document.
' Loading goes through LoadXML, from either a given XmlDocument or a file, which fills the fields
' and builds each Ratio from its own element; the colour text is converted only after LoadXML
' returns. CreateXMLDocument rebuilds a fresh document on every GetXMLString, GetXMLNode or
' SaveReport call, pulling each Ratio's node, which in turn pulls its MainLine nodes. The colour
' moves between Color and 0xRRGGBB text through the two private converters.
Imports System.Drawing

Public Class ReportData
    Dim _title As String
    Dim _companyLogo As String
    Dim _clientName As String
    Dim _farmName As String
    Dim _yearName As String
    Dim _notes As String
    Dim _dotColour As Color ' Stored in XML as 0x<RRGGBB>
    Dim _upperReport() As Ratio
    Dim _lowerReport() As Ratio
    Dim _xmlDoc As Xml.XmlDocument
    ''' <summary>
    ''' Text form of the dot colour: the raw DotColour text after loading, or normalized 0xRRGGBB
    ''' once DotColour or DotColourString is set; the New() and value constructors leave it Nothing.
    ''' </summary>
    Dim _colourString As String

    Public Sub New()
        _title = ""
        _companyLogo = ""
        _clientName = ""
        _notes = ""
        _farmName = ""
        _yearName = ""
        ' Written out by convertColourToHexString as 0xFF0000.
        _dotColour = Color.Red
        ReDim _upperReport(-1)
        ReDim _lowerReport(-1)
    End Sub
    Public Sub New(ByVal Title As String, ByVal CompanyLogo As String, _
                   ByVal ClientName As String, ByVal FarmName As String, _
                   ByVal YearName As String, ByVal Notes As String, _
                   ByVal DotColour As Color, ByVal UpperReport() As Ratio, _
                   ByVal LowerReport() As Ratio)

        _title = Title
        _companyLogo = CompanyLogo
        _clientName = ClientName
        _farmName = FarmName
        _yearName = YearName
        _notes = Notes
        _dotColour = DotColour
        ' Keeps references to the caller's arrays, so element changes made by either side are seen
        ' by both.
        _upperReport = UpperReport
        _lowerReport = LowerReport
    End Sub
    Public Sub New(ByVal Title As String, ByVal CompanyLogo As String, _
                   ByVal ClientName As String, ByVal FarmName As String, _
                   ByVal YearName As String, ByVal Notes As String, _
                   ByVal DotColour As Color)

        _title = Title
        _companyLogo = CompanyLogo
        _clientName = ClientName
        _farmName = FarmName
        _yearName = YearName
        _notes = Notes
        _dotColour = DotColour
        ReDim _upperReport(-1)
        ReDim _lowerReport(-1)
    End Sub
    ''' <summary>
    ''' Reads the DotColour text into DotColourString and converts it to a colour, as the file-name
    ''' constructor does.
    ''' </summary>
    Public Sub New(ByVal XMLDoc As Xml.XmlDocument)
        _xmlDoc = XMLDoc
        ' Must run before the conversion below, because LoadXML is what fills _colourString.
        LoadXML()
        _dotColour = convertHexStringToColor(_colourString)
    End Sub
    Public Sub Clear()
        Dim i, j As Integer

        For i = 0 To _upperReport.Length - 1
            _upperReport(i).Clear()
        Next
        For j = 0 To _lowerReport.Length - 1
            _lowerReport(j).Clear()
        Next
    End Sub
    ReadOnly Property [AllValuesSet]()
        Get
            ' True when both lists are empty; And evaluates every Ratio in both lists even after a
            ' False.
            Dim result As Boolean = True
            Dim i, j As Integer

            For i = 0 To _upperReport.Length - 1
                ' Test if all the ratios are OK
                result = result And _upperReport(i).AllValuesSet
            Next
            For j = 0 To _lowerReport.Length - 1
                ' Test if all the ratios are OK
                result = result And _lowerReport(j).AllValuesSet
            Next

            Return result
        End Get
    End Property
    Private Sub LoadXML()
        Dim xmlNode As Xml.XmlNode
        Dim item As Xml.XmlNode
        Dim xmlDoc2 As Xml.XmlDocument

        ' Both lists start empty so the loops below can grow them one item at a time with ReDim
        ' Preserve.
        ReDim _upperReport(-1)
        ReDim _lowerReport(-1)

        ' LastChild is taken as the root element after the XML declaration; unrecognized elements
        ' are ignored, and a missing one leaves its field as the constructor left it.
        For Each xmlNode In _xmlDoc.LastChild.ChildNodes
            Select Case xmlNode.Name
                Case "Title"
                    _title = xmlNode.InnerText
                Case "CompanyLogo"
                    _companyLogo = xmlNode.InnerText
                Case "ClientName"
                    _clientName = xmlNode.InnerText
                Case "YearName"
                    _yearName = xmlNode.InnerText
                Case "FarmName"
                    _farmName = xmlNode.InnerText
                Case "Notes"
                    _notes = xmlNode.InnerText
                Case "DotColour"
                    _colourString = xmlNode.InnerText
                Case "UpperReport"
                    For Each item In xmlNode.ChildNodes
                        ReDim Preserve _upperReport(_upperReport.Length)
                        xmlDoc2 = New Xml.XmlDocument
                        ' Each Ratio gets its own reloaded document because its constructor finds
                        ' the root through LastChild.
                        xmlDoc2.LoadXml(item.OuterXml)
                        _upperReport(_upperReport.Length - 1) = New Ratio(xmlDoc2)
                    Next
                Case "LowerReport"
                    For Each item In xmlNode.ChildNodes
                        ReDim Preserve _lowerReport(_lowerReport.Length)
                        xmlDoc2 = New Xml.XmlDocument
                        xmlDoc2.LoadXml(item.OuterXml)
                        _lowerReport(_lowerReport.Length - 1) = New Ratio(xmlDoc2)
                    Next
            End Select
        Next
    End Sub
    Public Sub New(ByVal FileName As String)
        _xmlDoc = New Xml.XmlDocument
        ' With no resolver, Load does not fetch external DTDs or entities referenced by the file.
        _xmlDoc.XmlResolver = Nothing
        _xmlDoc.Load(FileName)
        LoadXML()
        _dotColour = convertHexStringToColor(_colourString)
    End Sub
    ''' <summary>
    ''' ForFlash only changes the CompanyLogo text: the path from GetCompanyLogoForXML when True,
    ''' the stored path when False.
    ''' </summary>
    Private Sub CreateXMLDocument(ByVal ForFlash As Boolean)
        Dim xmlNode As Xml.XmlNode

        _xmlDoc = New Xml.XmlDocument

        ' Create XML declaration
        Dim xmldecl As Xml.XmlDeclaration = _xmlDoc.CreateXmlDeclaration("1.0", "utf-8", "")
        _xmlDoc.InsertBefore(xmldecl, _xmlDoc.DocumentElement)

        ' Create main element
        Dim e1 As Xml.XmlElement = _xmlDoc.CreateElement("ReportData")
        _xmlDoc.AppendChild(e1)

        ' Create some elements
        xmlNode = _xmlDoc.CreateElement("Title")
        _xmlDoc("ReportData").AppendChild(xmlNode)
        If ForFlash Then
            xmlNode = _xmlDoc.CreateElement("CompanyLogo")
            _xmlDoc("ReportData").AppendChild(xmlNode)
            _xmlDoc("ReportData").Item("CompanyLogo").InnerText = GetCompanyLogoForXML()
        Else
            xmlNode = _xmlDoc.CreateElement("CompanyLogo")
            _xmlDoc("ReportData").AppendChild(xmlNode)
            _xmlDoc("ReportData").Item("CompanyLogo").InnerText = _companyLogo
        End If

        xmlNode = _xmlDoc.CreateElement("ClientName")
        _xmlDoc("ReportData").AppendChild(xmlNode)
        xmlNode = _xmlDoc.CreateElement("FarmName")
        _xmlDoc("ReportData").AppendChild(xmlNode)
        xmlNode = _xmlDoc.CreateElement("YearName")
        _xmlDoc("ReportData").AppendChild(xmlNode)
        xmlNode = _xmlDoc.CreateElement("Notes")
        _xmlDoc("ReportData").AppendChild(xmlNode)
        xmlNode = _xmlDoc.CreateElement("DotColour")
        _xmlDoc("ReportData").AppendChild(xmlNode)

        ' Now add the data
        _xmlDoc("ReportData").Item("Title").InnerText = _title
        _xmlDoc("ReportData").Item("ClientName").InnerText = _clientName
        _xmlDoc("ReportData").Item("FarmName").InnerText = _farmName
        _xmlDoc("ReportData").Item("YearName").InnerText = _yearName
        _xmlDoc("ReportData").Item("Notes").InnerText = _notes
        ' Written through the converter rather than from _colourString, so the output is always
        ' 0xRRGGBB even if _colourString holds raw loaded text.
        _xmlDoc("ReportData").Item("DotColour").InnerText = convertColourToHexString(_dotColour)


        ' UpperReport and LowerReport are left out when empty; LoadXML then leaves the matching
        ' list empty.
        If _upperReport.Length > 0 Then
            Dim e2 As Xml.XmlElement = _xmlDoc.CreateElement("UpperReport")
            _xmlDoc("ReportData").AppendChild(e2)

            ' Create upper report
            For i As Integer = 0 To _upperReport.Length - 1
                xmlNode = _xmlDoc.ImportNode(_upperReport(i).GetXMLNode, True)
                _xmlDoc("ReportData").Item("UpperReport").AppendChild(xmlNode)
            Next
        End If
        If _lowerReport.Length > 0 Then
            Dim e2 As Xml.XmlElement = _xmlDoc.CreateElement("LowerReport")
            _xmlDoc("ReportData").AppendChild(e2)

            ' Create Lower Report
            For i As Integer = 0 To _lowerReport.Length - 1
                xmlNode = _xmlDoc.ImportNode(_lowerReport(i).GetXMLNode, True)
                _xmlDoc("ReportData").Item("LowerReport").AppendChild(xmlNode)
            Next
        End If
    End Sub

    Private Function convertColourToHexString(ByVal TheColour As Color) As String
        ' Convert Colour into 0x<RRGGBB>
        Dim CollateString As String

        CollateString = "0x"

        ' Pads single-digit bytes: R=10 formats as "A" and is written "0A", so Color.FromArgb(10,
        ' 128, 255) becomes 0x0A80FF.
        If TheColour.R.ToString("X").Length = 1 Then
            CollateString += "0" + TheColour.R.ToString("X")
        Else
            CollateString += TheColour.R.ToString("X")
        End If

        If TheColour.G.ToString("X").Length = 1 Then
            CollateString += "0" + TheColour.G.ToString("X")
        Else
            CollateString += TheColour.G.ToString("X")
        End If

        If TheColour.B.ToString("X").Length = 1 Then
            CollateString += "0" + TheColour.B.ToString("X")
        Else
            CollateString += TheColour.B.ToString("X")
        End If

        Return CollateString
    End Function
    Private Function convertHexStringToColor(ByVal HexString As String) As Color
        ' Both "0x" and "#" become the VB "&H" prefix so CInt parses the text as hex: "0xFF8000"
        ' becomes "&HFF8000", which is 16744448.
        HexString = HexString.Replace("0x", "&H")
        HexString = HexString.Replace("#", "&H")
        ' The inner FromArgb takes alpha from the top byte, which is 0 for six hex digits; the
        ' outer call forces alpha 255, giving R=255, G=128, B=0 for the example above.
        Return Color.FromArgb(255, Color.FromArgb(CInt(HexString)))
    End Function
    Public Function GetXMLString(ByVal ForFlash As Boolean) As String
        CreateXMLDocument(ForFlash)
        Return _xmlDoc("ReportData").OuterXml
    End Function
    Public Function GetXMLNode(ByVal ForFlash As Boolean) As Xml.XmlNode
        CreateXMLDocument(ForFlash)
        ' The returned node belongs to the document just built, so callers must import it before
        ' appending it elsewhere.
        Return _xmlDoc("ReportData")
    End Function
    Public Property [Title]() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
        End Set
    End Property

    Public Property [CompanyLogo]() As String
        Get
            Return _companyLogo
        End Get
        Set(ByVal value As String)
            _companyLogo = value
        End Set
    End Property

    Public Function GetCompanyLogoForXML() As String
        ' ToUpper lets ".bmp" and ".BMP" both match; a bitmap logo is swapped for a JPEG of the
        ' same name in the same folder, e.g. "logos\farm.bmp" gives "logos\farm.jpg".
        If _companyLogo.ToUpper.EndsWith(".BMP") Then
            Dim logoBMP As New System.Drawing.Bitmap(_companyLogo)
            Dim logoJpgPath As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(_companyLogo), System.IO.Path.GetFileNameWithoutExtension(_companyLogo) + ".jpg")
            ' An existing JPEG is reused as it is and not rewritten from the bitmap.
            If Not System.IO.File.Exists(logoJpgPath) Then
                logoBMP.Save(logoJpgPath, System.Drawing.Imaging.ImageFormat.Jpeg)
            End If
            ' Releases the bitmap and the file handle it holds on the .bmp.
            logoBMP.Dispose()
            Return logoJpgPath
        End If

        Return _companyLogo
    End Function
    Public Property [ClientName]() As String
        Get
            Return _clientName
        End Get
        Set(ByVal value As String)
            _clientName = value
        End Set
    End Property
    Public Property [FarmName]() As String
        Get
            Return _farmName
        End Get
        Set(ByVal value As String)
            _farmName = value
        End Set
    End Property
    Public Property [YearName]() As String
        Get
            Return _yearName
        End Get
        Set(ByVal value As String)
            _yearName = value
        End Set
    End Property
    Public Property [Notes]() As String
        Get
            Return _notes
        End Get
        Set(ByVal value As String)
            _notes = value
        End Set
    End Property
    Public Property [DotColour]() As Color
        Get
            Return _dotColour
        End Get
        Set(ByVal value As Color)
            _dotColour = value
            ' Keeps the text form in step with the colour, e.g. Color.Red gives "0xFF0000".
            _colourString = convertColourToHexString(_dotColour)
        End Set
    End Property
    Public Property [DotColourString]() As String
        Get
            Return _colourString
        End Get
        Set(ByVal value As String)
            _dotColour = convertHexStringToColor(value)
            ' Stores the normalized text, not the value passed in: "#FF8000" is kept as
            ' "0xFF8000".
            _colourString = convertColourToHexString(_dotColour)
        End Set
    End Property

    Property [UpperReport](ByVal [Index] As Integer) As Ratio
        Get
            Return _upperReport([Index])
        End Get
        Set(ByVal value As Ratio)
            _upperReport([Index]) = value
        End Set
    End Property
    Public Property [UpperReport]() As Ratio()
        Get
            Return _upperReport
        End Get
        Set(ByVal value As Ratio())
            _upperReport = value
        End Set
    End Property

    Property [LowerReport](ByVal [Index] As Integer) As Ratio
        Get
            Return _lowerReport([Index])
        End Get
        Set(ByVal value As Ratio)
            _lowerReport([Index]) = value
        End Set
    End Property
    Public Property [LowerReport]() As Ratio()
        Get
            Return _lowerReport
        End Get
        Set(ByVal value As Ratio())
            _lowerReport = value
        End Set
    End Property
    Public Sub SaveReport(ByVal FileName As String)
        ' ForFlash False keeps the stored logo path in the saved file rather than a JPEG path.
        CreateXMLDocument(False)
        _xmlDoc.Save(FileName)
    End Sub

End Class
