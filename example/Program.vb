' Loads a saved report, prints its header, whether every value is set and the XML for the Flash
' viewer; given a second path, clears the values and saves the cleared report there.
Module Program
    Sub Main(ByVal args() As String)
        Dim report As New ReportData(args(0))

        Console.WriteLine("Title: " & report.Title)
        Console.WriteLine("Client: " & report.ClientName)
        Console.WriteLine("Farm: " & report.FarmName)
        Console.WriteLine("AllValuesSet: " & report.AllValuesSet)
        Console.WriteLine(report.GetXMLString(True))

        If args.Length > 1 Then
            report.Clear()
            report.SaveReport(args(1))
        End If
    End Sub
End Module
