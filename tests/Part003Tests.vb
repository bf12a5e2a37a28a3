Imports System.Drawing
Imports Xunit

Public Class Part003Tests

    <Fact>
    Public Sub UpsLatest_ListsTheBatteries_AndShowPlotsTheEnteredNodes()
        Reset()
        ' Names follow a bank_string_battery pattern. The bank and string drop-downs are expected
        ' to hold their distinct parts: B1 to B3 and S1, S2.
        Dim Batteries As New Dictionary(Of Integer, String) From {{3, "B1_S1_BAT1"}, {10, "B1_S2_BAT1"}, {11, "B2_S1_BAT1"}, {12, "B2_S2_BAT2"}, {14, "B3_S1_BAT1"}}
        For Each Battery As KeyValuePair(Of Integer, String) In Batteries
            Node("WGRData", Battery.Key, 0, Battery.Value)
            ' Battery 11 gets no reading, so the range 10-12 later plots only 10 and 12, and 11 is
            ' missing from the legends.
            If Battery.Key <> 11 Then Reading("WGRData", "WTRReadings", Battery.Key, Now, 12 + Battery.Key / 10, 21, 0.02, 0, 0)
        Next
        ' The freezer's device ID is 1 while the batteries' is 0, and it is expected to stay out
        ' of the battery list.
        Node("WGRData", 1, 1, "Freezer")

        Dim Graph As Page = Page.Open("003_part/src/Graph_UPS_Latest.aspx")
        Assert.Equal(Batteries.Select(Function(b) b.Key & "-" & b.Value), Graph.Options("Battery_DropDownList"))
        Assert.Equal({"B1", "B2", "B3"}, Graph.Options("Bank_DropDownList"))
        Assert.Equal({"S1", "S2"}, Graph.Options("String_DropDownList"))

        ' Show is posted twice to check that charts and drop-downs survive repeated postbacks.
        For Show As Integer = 1 To 2
            Graph = Graph.Post("SelectedNodeID_TextBox", "3,10-12", "Show_Button", "Show")

            For Each Chart As String In {"Chart1", "Chart2", "Chart3"}
                Assert.EndsWith("| Legend: 3-B1_S1_BAT1, 10-B1_S2_BAT1, 12-B2_S2_BAT2", Graph.Attr(Chart, "alt"))
            Next
            ' Voltages 12.3, 13.0 and 13.2: node 10's point lies between the other two.
            Assert.InRange(Graph.Pixel("Chart1", Color.Red).Y, Graph.Pixel("Chart1", Color.Green).Y + 5, Graph.Pixel("Chart1", Color.Blue).Y - 5)
            Assert.Equal(Batteries.Select(Function(b) b.Key & "-" & b.Value), Graph.Options("Battery_DropDownList"))
            Assert.Equal({"B1", "B2", "B3"}, Graph.Options("Bank_DropDownList"))
            Assert.Equal({"S1", "S2"}, Graph.Options("String_DropDownList"))
        Next
    End Sub

    <Fact>
    Public Sub Diagnostic_ShowsEachNodesNewestReading_AndButtonRefreshes()
        Reset()
        Node("WGRData", 3, 3, "Freezer")
        ' Node 3 has two readings, and only the newer 2.5 should appear. Node 4 has no
        ' Nodesettings row yet is still expected to get a row.
        Sql("WGRData", "INSERT INTO Readings VALUES (3, @p0, 1.5)", Now.AddMinutes(-20))
        Sql("WGRData", "INSERT INTO Readings VALUES (3, @p0, 2.5)", Now.AddMinutes(-10))
        Sql("WGRData", "INSERT INTO Readings VALUES (4, @p0, 7.5)", Now.AddMinutes(-10))
        Dim Diagnostic As Page = Page.Open("003_part/src/Diagnostic.aspx")
        Assert.Matches("<td>Freezer</td><td>.+</td><td>2.5</td>", Diagnostic.Row("3"))
        Assert.Contains("<td>7.5</td>", Diagnostic.Row("4"))

        ' A reading at Now must replace 2.5 with 3.5 once Refresh is posted.
        Sql("WGRData", "INSERT INTO Readings VALUES (3, @p0, 3.5)", Now)
        Diagnostic = Diagnostic.Post("Button1", "Refresh")

        Assert.Contains("<td>3.5</td>", Diagnostic.Row("3"))
    End Sub
End Class
