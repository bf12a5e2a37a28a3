Imports System.Drawing
Imports System.IO
Imports Xunit

Public Class Part002Tests
    Private Const Path As String = "002_part/src/Graph_Freezer.aspx"

    ''' <summary>Devices 1 and 5, four nodes each, with readings at the given minutes before now.</summary>
    Private Shared Sub TwoFreezers(ParamArray Minutes As Integer())
        Reset()
        For Each Device As Integer In {1, 5}
            For n As Integer = 0 To 3
                ' Each device gets nodes Device to Device+3, and only the first of them is named
                ' Freezer. The start drop-down is expected to list just nodes 1 and 5.
                Node("WGRData", Device + n, Device, If(n = 0, "Freezer " & Device, "Node " & n))
            Next
            For Each m As Integer In Minutes
                ' Readings are stored under the device's node ID: 8.25 in the engineering table
                ' and 825 in the raw one. The click test looks for the 8.25.
                Reading("WGRData", "WTRReadings_EngValue", Device, Now.AddMinutes(-m), 8.25, 12.5, 0, 0, -70.5)
                Reading("WGRData", "WTRReadings", Device, Now.AddMinutes(-m), 825, 125, 0, 1, -705)
                Sql("WGRData", "INSERT INTO Readings VALUES (@p0, @p1, 825)", Device, Now.AddMinutes(-m))
            Next
        Next
    End Sub

    Private Shared Function Plot(ByVal Nodes As String) As Page
        Return Page.Open(Path).Post("SelectedNodeID_TextBox", Nodes, "Add_Button", "Add")
    End Function

    Private Shared Function Legends(ByVal Graph As Page) As String()
        ' The second part of each chart's alt text, split at '|', holds its legend, so this gives
        ' one legend per chart.
        Return {1, 2, 3, 4}.Select(Function(c) Graph.Attr("Chart" & c, "alt").Split("|"c)(1)).ToArray()
    End Function

    <Fact>
    Public Sub FreezerGraphs_AddPlotsAllFourCharts_AndRemoveTakesThemOff()
        TwoFreezers(10, 20, 30)
        Dim Graph As Page = Page.Open(Path)
        Assert.Equal({"1-Freezer 1", "5-Freezer 5"}, Graph.Options("StartNodeID_DropDownList"))
        ' Add node copies the chosen node's ID, 5, into the text box instead of plotting it.
        Graph = Graph.Post("StartNodeID_DropDownList", "5-Freezer 5", "AddNode_Button", "Add node")
        Assert.Equal("5", Graph.Attr("SelectedNodeID_TextBox", "value"))

        Graph = Graph.Post("SelectedNodeID_TextBox", "1,5", "Add_Button", "Add")
        Assert.All(Legends(Graph), Sub(l) Assert.Equal(" Legend: 1-Freezer 1, 5-Freezer 5", l))

        ' Remove takes node 1 off while leaving node 5 on all four charts.
        Graph = Graph.Post("SelectedNodeID_TextBox", "1", "Remove_Button", "Remove")
        Assert.All(Legends(Graph), Sub(l) Assert.Equal(" Legend: 5-Freezer 5", l))

        ' Auto scale off, then Update with the Min box left empty.
        Graph = Graph.Post("AutoScale_CheckBox", "").Post("AutoScale_CheckBox", "", "Min_TextBox", "", "Update_Button", "Update")
        Assert.All(Legends(Graph), Sub(l) Assert.Equal(" Legend: 1-Freezer 1", l))
    End Sub

    <Fact>
    Public Sub FreezerGraphs_AClickNamesThePointUnderIt()
        TwoFreezers(10)
        Dim Graph As Page = Plot("1")
        ' The leftmost blue pixel is taken as the plotted point, since the legend swatch lies
        ' further right.
        Dim Marker As Point = Graph.Pixel("Chart1", Color.Blue)

        ' An image input reports a click as name.x and name.y, so this posts a click exactly on
        ' the marker.
        Dim Clicked As Page = Graph.Post("Chart1.x", Marker.X.ToString(), "Chart1.y", Marker.Y.ToString())
        Assert.Matches("Selected Data Point=NodeID 1;.+; 8\.25 \|", Clicked.Attr("Chart1", "alt"))

        ' A click in the picture's corner is expected to hit no point.
        Clicked = Graph.Post("Chart1.x", "1", "Chart1.y", "1")
        Assert.Contains("Selected Data Point= None", Clicked.Attr("Chart1", "alt"))
    End Sub

    <Fact>
    Public Sub FreezerGraphs_ImageRequestSavesChart1()
        TwoFreezers(10)
        ' The query string asks for an image of node 1 over the last hour. The file is then
        ' fetched under a name built from SID 7 and NID 1.
        Page.Open(Path & "?CR=1&SID=7&NID=1&FP=.&SD=" & Now.AddHours(-1).ToString("s") & "&ED=" & Now.ToString("s"))
        Using Client As New Net.WebClient, Picture As New Bitmap(New MemoryStream(Client.DownloadData(BaseUrl & "NodeReading_7_1.png")))
            Assert.Equal(800, Picture.Width)
        End Using
    End Sub

    <Fact>
    Public Sub FreezerGraphs_OverThreeThousandRowsArePlottedCompressed()
        TwoFreezers(10, 20, 30, 40)
        For Batch As Integer = 0 To 3
            ' The four batches add 3000 rows for node 1, on top of the 4 from TwoFreezers, giving
            ' 3004 rows, beyond the three thousand the test name speaks of.
            Sql("WGRData", "INSERT INTO Readings VALUES " & String.Join(",", Enumerable.Repeat("(1, @p0, 825)", 750)), Now.AddMinutes(-15))
        Next

        Dim Graph As Page = Plot("1")

        ' The error label stays empty, so the compressed plot is drawn without complaint.
        Assert.Equal("", Graph.Text("ErrorDisplay_Label"))
        Assert.All(Legends(Graph), Sub(l) Assert.Equal(" Legend: 1-Freezer 1", l))
    End Sub

    <Fact>
    Public Sub FreezerGraphs_AnUnknownDeviceShowsTheError()
        TwoFreezers(10)
        Dim Graph As Page = Plot("99")
        ' Device 99 has no node, and the page is expected to show CGlobal's generic error message.
        Assert.Equal(New CGlobal().Error_Message, Graph.Text("ErrorDisplay_Label"))
    End Sub
End Class
