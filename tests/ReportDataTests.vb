''' <summary>
''' One test for each use a caller makes of the library, then the rules those uses rest on.
''' </summary>
Public Class ReportDataTests

    ''' <summary>
    ''' Saving writes the stored logo path unchanged, so this test passes even though the logo file
    ''' does not exist.
    ''' </summary>
    <Fact>
    Public Sub SaveReportWritesTheReportWithTheStoredLogoPath()
        Dim file As String = Path.Combine(NewFolder(), "report.xml")
        ' The logo does not exist: saving must not touch it, as the Flash XML would.
        Sample("/logos/logo.bmp").SaveReport(file)

        ' The saved file has a root element named ReportData, and each header field is a direct
        ' child of it.
        Dim root As Xml.XmlNode = Doc(IO.File.ReadAllText(file))("ReportData")
        Assert.Equal("/logos/logo.bmp", root("CompanyLogo").InnerText)
        Assert.Equal("Client", root("ClientName").InnerText)
        ' The sample colour R=10 G=255 B=0 becomes 0A, FF and 00 in hex, so the file is expected
        ' to hold it as 0x0AFF00.
        Assert.Equal("0x0AFF00", root("DotColour").InnerText)
        ' The Cows line (value 120) sits under MainLine/SubDefinitions, so this path shows how a
        ' MainLine nests its sub-lines.
        Assert.Equal("120", root.SelectSingleNode("UpperReport/Ratio/Data/MainLine/SubDefinitions/LineData/Value").InnerText)
        Assert.Equal("Feed", root.SelectSingleNode("LowerReport/Ratio/Description").InnerText)
    End Sub

    <Fact>
    Public Sub LoadingASavedReportGivesEverythingBack()
        Dim file As String = Path.Combine(NewFolder(), "report.xml")
        Sample("logo.png").SaveReport(file)

        Dim report As New ReportData(file)
        ' Both arrays are compared element by element, so the six header fields are checked in
        ' order with one assertion.
        Assert.Equal({"Ratios", "logo.png", "Client", "Farm", "2026", "Notes"},
                     {report.Title, report.CompanyLogo, report.ClientName, report.FarmName, report.YearName, report.Notes})
        ' Color.FromArgb(r, g, b) gives alpha 255, so the loaded colour must also come back opaque
        ' for Equal to pass.
        Assert.Equal(Color.FromArgb(255, 10, 255, 0), report.DotColour)
        Assert.Equal("Milk", report.UpperReport(0).Description)
        Assert.Equal("Litres=7500", Text(report.UpperReport(0).Data(0).Definition))
        Assert.Equal("Cows=120", Text(report.UpperReport(0).Data(0).SubDefinitions(0)))
        Assert.Equal("Concentrates=6.2", Text(report.LowerReport(0).Data(0).SubDefinitions(0)))
    End Sub

    <Fact>
    Public Sub AReportReadFromAnXmlDocumentConvertsItsDotColour()
        ' Replacing 0x with # before loading checks that the XmlDocument constructor also accepts
        ' the #RRGGBB form.
        Dim report As New ReportData(Doc(Sample("logo.png").GetXMLString(False).Replace("0x0AFF00", "#0AFF00")))

        Assert.Equal("#0AFF00", report.DotColourString)
        Assert.Equal(Color.FromArgb(255, 10, 255, 0), report.DotColour)
        ' Whatever form was read, output is expected to go back to the 0x form.
        Assert.Contains("<DotColour>0x0AFF00</DotColour>", report.GetXMLString(False))
        Assert.Equal("Cows=120", Text(report.UpperReport(0).Data(0).SubDefinitions(0)))
        Assert.Equal("Feed", report.LowerReport(0).Description)

        report.DotColourString = "0x00ff00"
        Assert.Equal(Color.FromArgb(255, 0, 255, 0), report.DotColour)
        ' The lowercase input comes back in uppercase, so the string is rebuilt from the colour
        ' rather than stored as given.
        Assert.Equal("0x00FF00", report.DotColourString)
    End Sub

    <Fact>
    Public Sub FlashXmlPointsAtAJpegMadeBesideTheBmp()
        Dim folder As String = NewFolder()
        Dim jpeg As String = Path.Combine(folder, "Logo.jpg")

        ' With True, the XML for the Flash viewer is expected to point at a Logo.jpg made in the
        ' BMP's folder.
        Assert.Equal(jpeg, Sample(NewBmp(folder)).GetXMLNode(True)("CompanyLogo").InnerText)
        ' A JPEG file starts with the bytes FF D8.
        Assert.Equal(New Byte() {&HFF, &HD8}, IO.File.ReadAllBytes(jpeg).Take(2))
    End Sub

    <Fact>
    Public Sub FlashXmlReusesAnExistingJpegAndKeepsAnyOtherLogo()
        Dim folder As String = NewFolder()
        Dim jpeg As String = Path.Combine(folder, "Logo.jpg")
        IO.File.WriteAllText(jpeg, "kept")

        Assert.Contains("<CompanyLogo>" & jpeg & "</CompanyLogo>", Sample(NewBmp(folder)).GetXMLString(True))
        Assert.Equal("kept", IO.File.ReadAllText(jpeg))
        ' A logo that is not a BMP passes through unchanged even in the Flash XML.
        Assert.Equal("/logos/logo.png", Sample("/logos/logo.png").GetXMLNode(True)("CompanyLogo").InnerText)
    End Sub

    <Fact>
    Public Sub AllValuesSetNeedsEveryLineOfBothLists()
        ' The logo does not count toward AllValuesSet, and a report with no lists is expected to
        ' count as fully set.
        Assert.True(Sample("").AllValuesSet)
        Assert.True(New ReportData().AllValuesSet)

        Dim report As ReportData = Sample("")
        report.LowerReport(0).Data(0).AddSubDefinition(Line("Forage", ""))
        Assert.False(report.LowerReport(0).Data(0).SubDefinitions(1).AllValuesSet)
        Assert.False(report.LowerReport(0).Data(0).AllValuesSet)
        Assert.False(report.LowerReport(0).AllValuesSet)
        Assert.False(report.AllValuesSet)

        report = Sample("")
        ' A new LineData has an empty value, so a missing Definition also makes the report unset.
        report.UpperReport(0).Data(0).Definition = New LineData
        Assert.False(report.AllValuesSet)
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheValuesOfBothListsAndKeepsTheDescriptions()
        Dim report As ReportData = Sample("")
        report.Clear()

        Assert.False(report.AllValuesSet)
        ' After Clear the description is still there while the value is empty, which gives
        ' "Litres=".
        Assert.Equal("Litres=", Text(report.UpperReport(0).Data(0).Definition))
        Assert.Equal("Cows=", Text(report.UpperReport(0).Data(0).SubDefinitions(0)))
        Assert.False(report.LowerReport(0).AllValuesSet)
    End Sub

    <Fact>
    Public Sub EditedListsAreWhatIsSaved()
        Dim main As New MainLine(Line("Litres", "7500"))
        main.AddSubDefinition(Line("A", "1"))
        main.AddSubDefinition(Line("B", "2"))
        main.AddSubDefinition(Line("C", "3"))
        ' Index 3 is past the three sub-lines A, B and C, and the final assertion requires the
        ' list to stay as it was; deleting 0 then leaves B, C, and setting index 1 gives B, D.
        main.DeleteSubDefinition(3)
        main.DeleteSubDefinition(0)
        main.SubDefinitions(1) = Line("D", "4")
        main.Definition = Line("Total", "9")
        Assert.Equal({"B=2", "D=4"}, Array.ConvertAll(main.SubDefinitions, AddressOf Text))

        Dim ratio As New Ratio("Milk")
        ratio.AddData(New MainLine(Line("X", "1")))
        ratio.AddData(main)
        ratio.DeleteData(0)
        ratio.Data(0).AddSubDefinition(Line("E", "5"))

        ' Reloading from the saved XML proves that the edits went into the stored lists and not
        ' into a cached copy.
        Dim saved As New Ratio(Doc(ratio.GetXMLString()))
        Assert.Single(saved.Data)
        Assert.Equal("Total=9", Text(saved.Data(0).Definition))
        Assert.Equal({"B=2", "D=4", "E=5"}, Array.ConvertAll(saved.Data(0).SubDefinitions, AddressOf Text))
    End Sub

    <Fact>
    Public Sub SubDefinitionsCanBeEmptiedAndRefilled()
        Dim main As New MainLine(Line("Litres", "7500"))
        ' Setting the list to Nothing must still let AddSubDefinition work, and deleting the last
        ' line must leave an empty list rather than Nothing.
        main.SubDefinitions = Nothing
        main.AddSubDefinition(Line("A", "1"))
        main.DeleteSubDefinition(0)
        Assert.Empty(main.SubDefinitions)
    End Sub

    <Fact>
    Public Sub RatioAndMainLineRoundTripOnTheirOwn()
        Dim ratio As Ratio = Sample("").UpperReport(0)
        Dim copy As New Ratio(Doc(ratio.GetXMLString()))
        ' Comparing the XML text of both objects checks the round trip without looking at each
        ' field.
        Assert.Equal(ratio.GetXMLString(), copy.GetXMLString())

        Dim main As New MainLine(Doc(ratio.Data(0).GetXMLNode().OuterXml))
        Assert.Equal("Litres=7500", Text(main.Definition))
        Assert.Equal("Cows=120", Text(main.SubDefinitions(0)))
    End Sub

    <Fact>
    Public Sub EmptyListsAreLeftOutAndReloadEmpty()
        ' A report with no ratios must write no list elements at all, and reading that back must
        ' give empty lists rather than Nothing.
        Dim xml As String = New ReportData().GetXMLString(False)
        Assert.DoesNotContain("<UpperReport", xml)
        Assert.DoesNotContain("<LowerReport", xml)
        Dim report As New ReportData(Doc(xml))
        Assert.Empty(report.UpperReport)
        Assert.Empty(report.LowerReport)

        Dim ratio As New Ratio("Empty")
        Assert.DoesNotContain("<Data", ratio.GetXMLString())
        Assert.Empty(New Ratio(Doc(ratio.GetXMLString())).Data)

        ' A Nothing entry is expected to be left out when saving, so after reloading, the Litres
        ' line is at index 0.
        ratio.Data = {Nothing, New MainLine(Line("Litres", "7500"))}
        Assert.Equal("Litres=7500", Text(New Ratio(Doc(ratio.GetXMLString())).Data(0).Definition))
    End Sub

    ''' <summary>
    ''' A report as a caller builds it: header, dot colour R=10 G=255 B=0, one ratio in each list.
    ''' </summary>
    Private Function Sample(ByVal Logo As String) As ReportData
        ' Setting each header field and both lists through the properties follows how a caller
        ' builds a report.
        Dim report As New ReportData()
        report.Title = "Ratios"
        report.CompanyLogo = Logo
        report.ClientName = "Client"
        report.FarmName = "Farm"
        report.YearName = "2026"
        report.Notes = "Notes"
        ' This three-argument overload gives alpha 255.
        report.DotColour = Color.FromArgb(10, 255, 0)

        Dim upper As New MainLine(Line("Litres", "7500"))
        upper.AddSubDefinition(Line("Cows", "120"))
        Dim lower As New MainLine(Line("Cost", "9.5"))
        lower.AddSubDefinition(Line("Concentrates", "6.2"))
        report.UpperReport = {New Ratio("Milk", {upper})}
        report.LowerReport = {New Ratio("Feed", {lower})}
        Return report
    End Function

    ''' <summary>
    ''' LineData has no setters: a line with a value comes from its XML.
    ''' </summary>
    Private Function Line(ByVal Description As String, ByVal Value As String) As LineData
        ' The document has no declaration, so its LastChild is the LineData element that the
        ' LineData constructor reads.
        Return New LineData(Doc("<LineData><Description>" & Description & "</Description><Value>" & Value & "</Value></LineData>"))
    End Function

    Private Function Text(ByVal Line As LineData) As String
        ' Each GetXMLNode call rebuilds the node from the current fields, so calling it twice
        ' reads the same values.
        Return Line.GetXMLNode()("Description").InnerText & "=" & Line.GetXMLNode()("Value").InnerText
    End Function

    Private Function Doc(ByVal Source As String) As Xml.XmlDocument
        ' Assigning to the function name sets its return value.
        Doc = New Xml.XmlDocument
        Doc.LoadXml(Source)
    End Function

    Private Function NewFolder() As String
        ' A new GUID folder for each test keeps the tests from sharing files such as Logo.jpg.
        NewFolder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(NewFolder)
    End Function

    Private Function NewBmp(ByVal Folder As String) As String
        ' The BMP is named Logo.Bmp, and the tests expect the JPEG to be Logo.jpg in the same
        ' folder.
        NewBmp = Path.Combine(Folder, "Logo.Bmp")
        Using logo As New Bitmap(4, 4)
            logo.Save(NewBmp, Imaging.ImageFormat.Bmp)
        End Using
    End Function

End Class
