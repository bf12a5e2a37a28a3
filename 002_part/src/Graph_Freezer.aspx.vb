Imports System.Drawing
Imports Dundas.Charting.WebControl
Imports System.Data.SqlClient
Imports System.Configuration

Partial Class Graph_Freezer
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Shared helper for each request. Every method logs through it and writes caught exceptions to
    ''' the event log with it. The AddNode_* methods also get node lists, units, deltas and
    ''' compressed data from it. After a failure, its Error_Message is copied into
    ''' ErrorDisplay_Label.
    ''' </summary>
    Private globalObject As New CGlobal
    ''' <summary>
    ''' Maps each NodeID from the Nodesettings table to its DeviceID. Instance fields are rebuilt on
    ''' every request, so FillNodeList must fill this again each time. The AddNode_* methods look up
    ''' each selected ID here and then query readings under the DeviceID they get back.
    ''' </summary>
    Dim Device_NodeID As New Dictionary(Of Integer, Integer)
    ''' <summary>
    ''' Maps a DeviceID to its description. It is filled only from settings rows whose DeviceID
    ''' equals their NodeID. The AddNode_* methods build legend text from it: node 7 mapped to
    ''' device 7 with description "Freezer" gives "7-Freezer".
    ''' </summary>
    Dim Device_Description As New Dictionary(Of Integer, String)
    ''' <summary>
    ''' Runs on every request before any button or checkbox handler. That order means chart settings
    ''' and both dictionaries are ready when those handlers rebuild series. When the query string
    ''' carries CR=1, it also fills the charts and saves Chart1 as an image.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        globalObject.Log("Enter Page_Load()", "WGRWebApp", "Graph.aspx.vb")
        If Not (Page.IsPostBack) Then
            ' Only on the first visit does the range default to the last two hours. The Date is
            ' turned into text with the server's culture. Postbacks keep whatever the user typed,
            ' and the AddNode_* queries send that text as @StartDT and @EndDT.
            StartDT_TextBox.Text = Now.AddHours(-2)
            EndDT_TextBox.Text = Now
        End If
        ' Must come before any handler runs, because every AddNode_* method reads Device_NodeID
        ' and Device_Description, which start empty on each request.
        FillNodeList()
        ' AJAX zoom together with an X cursor lets the user drag out a time span on each chart;
        ' ResetGraph returns the axes to the full range.
        Chart1.AJAXZoomEnabled = True
        Chart2.AJAXZoomEnabled = True
        Chart3.AJAXZoomEnabled = True
        Chart4.AJAXZoomEnabled = True
        Chart1.ChartAreas("Default").CursorX.UserEnabled = True
        Chart2.ChartAreas("Default").CursorX.UserEnabled = True
        Chart3.ChartAreas("Default").CursorX.UserEnabled = True
        Chart4.ChartAreas("Default").CursorX.UserEnabled = True
        ' The Y cursor follows the checkbox as already posted, so when
        ' YAXISZOOM_CheckBox_CheckedChanged later rebuilds the series, the new setting is already
        ' in place.
        If YAXISZOOM_CheckBox.Checked = True Then
            Chart1.ChartAreas("Default").CursorY.UserEnabled = True
            Chart2.ChartAreas("Default").CursorY.UserEnabled = True
            Chart3.ChartAreas("Default").CursorY.UserEnabled = True
            Chart4.ChartAreas("Default").CursorY.UserEnabled = True
        Else
            Chart1.ChartAreas("Default").CursorY.UserEnabled = False
            Chart2.ChartAreas("Default").CursorY.UserEnabled = False
            Chart3.ChartAreas("Default").CursorY.UserEnabled = False
            Chart4.ChartAreas("Default").CursorY.UserEnabled = False
        End If
        ' Asks each chart to carry all of its content in the state it round-trips for AJAX
        ' callbacks, so zooming works on the series already drawn.
        Chart1.CallbackStateContent = Dundas.Charting.WebControl.CallbackStateContent.All
        Chart2.CallbackStateContent = Dundas.Charting.WebControl.CallbackStateContent.All
        Chart3.CallbackStateContent = Dundas.Charting.WebControl.CallbackStateContent.All
        Chart4.CallbackStateContent = Dundas.Charting.WebControl.CallbackStateContent.All
        ' NaN for minimum and maximum lets each chart take its Y range from the data.
        ' StartFromZero False keeps the axis from stretching to include zero, so readings between
        ' -20 and -15 get an axis around that band rather than -20 to 0.
        If AutoScale_CheckBox.Checked = True Then
            Chart1.ChartAreas("Default").AxisY.Minimum = Double.NaN
            Chart1.ChartAreas("Default").AxisY.Maximum = Double.NaN
            Chart1.ChartAreas("Default").AxisY.StartFromZero = False
            Chart2.ChartAreas("Default").AxisY.Minimum = Double.NaN
            Chart2.ChartAreas("Default").AxisY.Maximum = Double.NaN
            Chart2.ChartAreas("Default").AxisY.StartFromZero = False
            Chart3.ChartAreas("Default").AxisY.Minimum = Double.NaN
            Chart3.ChartAreas("Default").AxisY.Maximum = Double.NaN
            Chart3.ChartAreas("Default").AxisY.StartFromZero = False
            Chart4.ChartAreas("Default").AxisY.Minimum = Double.NaN
            Chart4.ChartAreas("Default").AxisY.Maximum = Double.NaN
            Chart4.ChartAreas("Default").AxisY.StartFromZero = False
        Else
            ' An empty or unreadable box leaves that end of the axis to the data.
            Dim AxisValue As Double
            ' In this branch only Chart1's Y axis takes the typed limits. A box reading "5" sets
            ' that end to 5.
            Chart1.ChartAreas("Default").AxisY.Minimum = If(Double.TryParse(Min_TextBox.Text, AxisValue), AxisValue, Double.NaN)
            Chart1.ChartAreas("Default").AxisY.Maximum = If(Double.TryParse(Max_TextBox.Text, AxisValue), AxisValue, Double.NaN)
        End If
        ' Y intervals are plain numbers and X intervals are days; each AddNode_* method sets the X
        ' interval again on its own chart when it adds a series.
        Chart1.ChartAreas("Default").AxisY.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Number
        Chart1.ChartAreas("Default").AxisX.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Days
        Chart2.ChartAreas("Default").AxisY.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Number
        Chart2.ChartAreas("Default").AxisX.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Days
        Chart3.ChartAreas("Default").AxisY.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Number
        Chart3.ChartAreas("Default").AxisX.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Days
        Chart4.ChartAreas("Default").AxisY.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Number
        Chart4.ChartAreas("Default").AxisX.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Days
        ' Clears any message from the last request; a Catch later in this request can set it
        ' again.
        ErrorDisplay_Label.Text = ""


        Dim SiteID As String
        Dim NodeID As String
        Dim FilePath As String
        Dim StartDate As String
        Dim EndDate As String

        ' In image mode, SID goes into the file name, NID becomes the node selection, FP the
        ' target folder, SD and ED the range, and CR switches the mode on.
        SiteID = Context.Request.QueryString("SID")
        NodeID = Context.Request.QueryString("NID")
        FilePath = Context.Request.QueryString("FP")
        StartDate = Context.Request.QueryString("SD")
        EndDate = Context.Request.QueryString("ED")

        ' QueryString gives Nothing for an absent key, and Nothing = "" is True in VB, so absent
        ' and empty values both take these defaults. Start and end dates become yesterday's and
        ' today's midnight, stored as text.
        If NodeID = "" Then
            NodeID = "1-255"
        End If
        If SiteID = "" Then
            SiteID = "0"
        End If
        If StartDate = "" Then
            StartDate = Now.AddDays(-1).Date
        End If
        If EndDate = "" Then
            EndDate = Now.Date
        End If

        Dim CreateImageFlag As String
        CreateImageFlag = Context.Request.QueryString("CR")
        ' Only CR=1 runs CreateImage; any other value or none leaves the page as an interactive
        ' view.
        If CreateImageFlag = "1" Then
            CreateImage(SiteID, NodeID, FilePath, StartDate, EndDate)
        End If
    End Sub

    ''' <summary>
    ''' Fills all four charts from the query-string values, then saves Chart1 alone as a PNG. The
    ''' values are written into the textboxes first because every AddNode_* method reads the range
    ''' and the selection from those boxes, not from parameters.
    ''' </summary>
    Private Sub CreateImage(ByVal SiteID As String, ByVal NodeID As String, ByVal FilePath As String, ByVal StartDate As String, ByVal EndDate As String)
        ClearAllGraph()
        StartDT_TextBox.Text = StartDate
        EndDT_TextBox.Text = EndDate
        SelectedNodeID_TextBox.Text = NodeID
        AddNode()
        Dim fullimagePath As String
        Dim imageFileName As String
        ' SID "3" with NID "1-255" gives "NodeReading_3_1-255.png". A NID holding a character such
        ' as '/' or ':' makes the name invalid, and the method returns without saving.
        imageFileName = "NodeReading_" & SiteID & "_" & NodeID & ".png"
        If imageFileName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 Then
            Exit Sub
        End If
        ' FP names a folder inside the application's folder; a path that leads out of it saves nothing.
        fullimagePath = System.IO.Path.GetFullPath(System.IO.Path.Combine(Request.PhysicalApplicationPath, FilePath & "\" & imageFileName).Replace("\", System.IO.Path.DirectorySeparatorChar))
        ' GetFullPath has already collapsed any ".." segments, so an FP of "..\other" resolves to
        ' a folder outside the application path and fails this prefix test.
        If Not fullimagePath.StartsWith(Request.PhysicalApplicationPath) Then
            Exit Sub
        End If
        ' Writes the rendered Chart1 with the series AddNode put in it; Chart2 to Chart4 are
        ' filled but not written.
        Chart1.Save(fullimagePath)

    End Sub

    ''' <summary>
    ''' Starts over: it drops every series, cancels any zoom, then queries all four readings in the
    ''' same order AddNode uses.
    ''' </summary>
    Protected Sub Add_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Add_Button.Click
        globalObject.Log("Enter Add_Button_Click()", "WGRWebApp", "Graph.aspx.vb")
        ClearAllGraph()
        ResetGraph()
        AddNode_CS1()
        AddNode_CS2()
        AddNode_TC()
        AddNode_DS()
        globalObject.Log("Exit Add_Button_Click()", "WGRWebApp", "Graph.aspx.vb")
    End Sub

    ''' <summary>
    ''' Fills the four charts in a fixed order. Each call opens its own connection and catches its
    ''' own errors, so a failure while loading one chart still lets the later ones load.
    ''' </summary>
    Private Sub AddNode()
        AddNode_CS1()
        AddNode_CS2()
        AddNode_TC()
        AddNode_DS()
    End Sub
    ''' <summary>
    ''' For each selected node, reads Reading1 from WTRReadings_EngValue within the textbox range
    ''' into Chart1 as a line series named "NodeID n". The rows are plotted raw or thinned,
    ''' depending on the combined row count of the whole selection.
    ''' </summary>
    Private Sub AddNode_CS1()

        ' With no selection nothing is queried, and Chart1 stays as ClearAllGraph left it.
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If
        Dim WGRDataConnectionString As String
        WGRDataConnectionString = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString()

        Dim SQL As String = ""
        Dim Iterator As Integer = 0
        Dim NodeIDList As List(Of Integer)
        ' Turns the selection text into the list of node IDs to plot, in the order they will be
        ' added.
        NodeIDList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
        Dim NodeCount As Integer
        Dim NodeID As Integer
        Dim TotalRowCount As Integer
        ' One count covers all selected nodes together, taken from the Readings table, so a single
        ' threshold picks raw or compressed plotting for every series in this call. Three nodes
        ' with 1200 rows each total 3600, so each series is compressed even though any one alone
        ' is under 3000.
        TotalRowCount = GetTotalRowCount(NodeIDList, StartDT_TextBox.Text, EndDT_TextBox.Text)

        NodeCount = 0
        NodeID = 0
        Dim ptrSQLCon As SqlConnection = Nothing
        Dim ChartData As New Dictionary(Of DateTime, Double)
        Dim SeriesName As String = ""

        Try
            Dim SQL_NodeOrder As String = ""
            ptrSQLCon = New SqlClient.SqlConnection(WGRDataConnectionString)
            ptrSQLCon.Open()

            ' One connection serves the whole loop. Each reader is closed before the next
            ' ExecuteReader, since a connection without multiple active result sets holds only one
            ' open reader at a time.
            For NodeCount = 0 To NodeIDList.Count - 1
                NodeID = NodeIDList.Item(NodeCount)
                Dim HazardName As String
                Dim Units As String
                Units = globalObject.GetNodeIDUnits(NodeID)
                Dim Deviceunits As String = ""
                Dim Deviceid As Integer
                ' A node missing from Device_NodeID raises KeyNotFoundException. The Catch below
                ' logs it, and the remaining nodes in the list are not drawn.
                Deviceid = Device_NodeID(NodeID)
                HazardName = "Low Stage Current"
                ' Chart1 names series by the plain node ID; Chart2 to Chart4 add 1, 2 and 3, and
                ' Remove_Button_Click builds the same names to find them.
                Dim NodeSeriesName As String = "NodeID " & NodeID
                ' A series already present under this name, for example when the same node is
                ' listed twice, is only enabled again and not queried a second time.
                If (ContainsSeriesForChart1(NodeSeriesName) > -1) Then
                    Chart1.Series(NodeSeriesName).Enabled = True
                Else
                    ' The legend keeps the selected node ID. NodeID is then overwritten with the
                    ' device ID, so the query and the delta lookup below both use the device.
                    SeriesName = NodeID & "-" & Device_Description(Deviceid)
                    NodeID = Deviceid
                    ' NodeID is an Integer, so the concatenation adds only digits, while both
                    ' dates travel as parameters. Rows come back newest first.
                    SQL = "Select NodeID, [TimeStamp],Reading1 from dbo.WTRReadings_EngValue  where NodeID=" & NodeID & " and  [Timestamp] between @StartDT and @EndDT ORDER by NodeID ASC,[timestamp] DESC"
                    Dim ptrSQLcmd As New SqlCommand(SQL, ptrSQLCon)
                    ptrSQLcmd.Parameters.AddWithValue("@StartDT", StartDT_TextBox.Text)
                    ptrSQLcmd.Parameters.AddWithValue("@EndDT", EndDT_TextBox.Text)
                    Dim Reader As SqlClient.SqlDataReader = ptrSQLcmd.ExecuteReader()
                    Dim datetimeReading As DateTime
                    ' With no rows, no series is added, so the legend gets no empty entry for this
                    ' node.
                    If Not (Reader.HasRows) Then
                        Reader.Close()
                        ptrSQLcmd = Nothing
                        Continue For
                    End If

                    Chart1.Series.Add(NodeSeriesName)
                    Dim Reading As Double = 0
                    ' Below 3000 rows in total, every row becomes a point, repeated timestamps
                    ' included.
                    If TotalRowCount < 3000 Then
                        While Reader.Read()
                            datetimeReading = Reader(1)
                            Reading = Reader(2)
                            Chart1.Series(NodeSeriesName).Points.AddXY(datetimeReading, Reading)
                        End While

                    Else
                        ' ChartData is reused across the loop and emptied for each node. Only the
                        ' first row read for a timestamp is kept, and later rows with the same
                        ' time are dropped.
                        ChartData.Clear()
                        While Reader.Read()
                            If Not ChartData.ContainsKey(Reader(1)) Then
                                ChartData.Add(Reader(1), Reader(2))
                            End If
                        End While

                        Dim deltaValue As Integer

                        ' The delta is looked up by device ID, since NodeID now holds it.
                        ' GetCompressedData thins the points with that delta, and only the thinned
                        ' points reach the chart.
                        deltaValue = globalObject.GetNodeIDDelta(NodeID)
                        Dim ChartDataCompressed As Dictionary(Of DateTime, Double)
                        ChartDataCompressed = globalObject.GetCompressedData(ChartData, deltaValue)

                        For Each keyValuePair As KeyValuePair(Of DateTime, Double) In ChartDataCompressed
                            datetimeReading = keyValuePair.Key
                            Reading = keyValuePair.Value
                            Chart1.Series(NodeSeriesName).Points.AddXY(datetimeReading, Reading)
                        Next
                    End If
                    Dim tooltip_Status As Boolean

                    tooltip_Status = Tooltip_CheckBox.Checked

                    ' Raw data gets one-pixel lines with four-pixel circle markers in the series
                    ' colour; compressed data gets two-pixel lines without markers.
                    If TotalRowCount < 3000 Then
                        Chart1.Series(NodeSeriesName).Type = Dundas.Charting.WebControl.SeriesChartType.Line
                        Chart1.Series(NodeSeriesName).ShadowOffset = 0
                        Chart1.ChartAreas("Default").AxisX.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Days
                        Chart1.Series(NodeSeriesName).MarkerStyle = Dundas.Charting.WebControl.MarkerStyle.Circle
                        Chart1.Series(NodeSeriesName).MarkerSize = 4
                        Chart1.Series(NodeSeriesName).MarkerColor = Chart1.Series(NodeSeriesName).Color
                        Chart1.Series(NodeSeriesName).LegendText = SeriesName
                        Chart1.Series(NodeSeriesName).BorderWidth = 1
                        If tooltip_Status = True Then
                            ' Shows series name, X in general format and Y to two decimals. VB
                            ' strings have no escapes, so "\n" reaches the chart as a literal
                            ' backslash and n.
                            Chart1.Series(NodeSeriesName).ToolTip = "#SER;" & "\n" & "#VALX{g}," & "\n" & "#VALY{F2}"
                        End If
                    Else
                        Chart1.Series(NodeSeriesName).Type = Dundas.Charting.WebControl.SeriesChartType.Line
                        Chart1.Series(NodeSeriesName).ShadowOffset = 0
                        Chart1.ChartAreas("Default").AxisX.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Days
                        Chart1.Series(NodeSeriesName).LegendText = SeriesName
                        Chart1.Series(NodeSeriesName).BorderWidth = 2
                        If tooltip_Status = True Then
                            Chart1.Series(NodeSeriesName).ToolTip = "#SER;" & "\n" & "#VALX{g}," & "\n" & "#VALY{F2}"
                        End If
                    End If


                    ' Marks X values as DateTime so the axis labels and #VALX show times rather
                    ' than raw numbers.
                    Chart1.Series(NodeSeriesName).XValueType = Dundas.Charting.WebControl.ChartValueTypes.DateTime
                    Reader.Close()
                    ptrSQLcmd = Nothing
                End If
            Next
            ' The Catch below closes the connection on the failure path as well.
            ptrSQLCon.Close()
        Catch Ex As Exception
            ' Any failure ends the whole loop: a SQL error, a missing dictionary key, or a NULL
            ' reading that cannot become a Double. Series added before the failure stay on the
            ' chart.
            If ptrSQLCon IsNot Nothing Then
                ptrSQLCon.Close()
            End If
            globalObject.WriteToEventLog(Ex.Message, EventLogEntryType.Error)
            globalObject.Log(Ex.Message, "WGRWebApp", "Graph.aspx.vb")
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub
    ''' <summary>
    ''' Same flow as AddNode_CS1, but it reads Reading2 into Chart2 under series names shifted up by
    ''' one.
    ''' </summary>
    Private Sub AddNode_CS2()
        If (SelectedNodeID_TextBox.Text = "") Then
            Exit Sub
        End If
        Dim WGRDataConnectionString As String
        WGRDataConnectionString = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString()

        Dim SQL As String = ""
        Dim Iterator As Integer = 0
        Dim NodeIDList As List(Of Integer)
        NodeIDList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
        Dim NodeCount As Integer
        Dim NodeID As Integer
        Dim TotalRowCount As Integer
        TotalRowCount = GetTotalRowCount(NodeIDList, StartDT_TextBox.Text, EndDT_TextBox.Text)

        NodeCount = 0
        NodeID = 0
        Dim ptrSQLCon As SqlConnection = Nothing
        Dim ChartData As New Dictionary(Of DateTime, Double)
        Dim SeriesName As String = ""

        Try
            Dim SQL_NodeOrder As String = ""
            ptrSQLCon = New SqlClient.SqlConnection(WGRDataConnectionString)
            ptrSQLCon.Open()

            For NodeCount = 0 To NodeIDList.Count - 1
                NodeID = NodeIDList.Item(NodeCount)
                Dim HazardName As String
                Dim Units As String
                Units = globalObject.GetNodeIDUnits(NodeID)
                Dim Deviceunits As String = ""
                Dim Deviceid As Integer
                Deviceid = Device_NodeID(NodeID)
                HazardName = "High Stage Current"
                ' In VB, & binds more loosely than +, so this is "NodeID " & (NodeID + 1): node 5
                ' becomes "NodeID 6" in Chart2.
                Dim NodeSeriesName As String = "NodeID " & NodeID + 1
                If (ContainsSeriesForChart2(NodeSeriesName) > -1) Then
                    Chart2.Series(NodeSeriesName).Enabled = True
                Else
                    ' Legend text uses the selected node ID before NodeID is replaced by the
                    ' device ID on the next line.
                    SeriesName = NodeID & "-" & Device_Description(Deviceid)
                    NodeID = Deviceid
                    SQL = "Select NodeID, [TimeStamp],Reading2 from dbo.WTRReadings_EngValue  where NodeID=" & NodeID & " and  [Timestamp] between @StartDT and @EndDT ORDER by NodeID ASC,[timestamp] DESC"
                    Dim ptrSQLcmd As New SqlCommand(SQL, ptrSQLCon)
                    ptrSQLcmd.Parameters.AddWithValue("@StartDT", StartDT_TextBox.Text)
                    ptrSQLcmd.Parameters.AddWithValue("@EndDT", EndDT_TextBox.Text)
                    Dim Reader As SqlClient.SqlDataReader = ptrSQLcmd.ExecuteReader()
                    Dim datetimeReading As DateTime
                    If Not (Reader.HasRows) Then
                        Reader.Close()
                        ptrSQLcmd = Nothing
                        Continue For
                    End If

                    Chart2.Series.Add(NodeSeriesName)
                    Dim Reading As Double = 0

                    If (TotalRowCount < 3000) Then
                        While Reader.Read()
                            datetimeReading = Reader(1)
                            Reading = Reader(2)
                            Chart2.Series(NodeSeriesName).Points.AddXY(datetimeReading, Reading)
                        End While
                    Else
                        ' Keeps the first row for each timestamp before thinning, as in
                        ' AddNode_CS1.
                        ChartData.Clear()
                        While Reader.Read()
                            If Not ChartData.ContainsKey(Reader(1)) Then
                                ChartData.Add(Reader(1), Reader(2))
                            End If
                        End While

                        Dim deltaValue As Integer
                        ' The delta comes from the device ID, because NodeID was overwritten
                        ' above.
                        deltaValue = globalObject.GetNodeIDDelta(NodeID)
                        Dim ChartDataCompressed As Dictionary(Of DateTime, Double)
                        ChartDataCompressed = globalObject.GetCompressedData(ChartData, deltaValue)

                        For Each keyValuePair As KeyValuePair(Of DateTime, Double) In ChartDataCompressed
                            datetimeReading = keyValuePair.Key
                            Reading = keyValuePair.Value
                            Chart2.Series(NodeSeriesName).Points.AddXY(datetimeReading, Reading)
                        Next
                    End If
                    Dim tooltip_Status As Boolean

                    tooltip_Status = Tooltip_CheckBox.Checked


                    If (TotalRowCount < 3000) Then
                        Chart2.Series(NodeSeriesName).Type = Dundas.Charting.WebControl.SeriesChartType.Line
                        Chart2.Series(NodeSeriesName).ShadowOffset = 0
                        Chart2.ChartAreas("Default").AxisX.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Days
                        Chart2.Series(NodeSeriesName).MarkerStyle = Dundas.Charting.WebControl.MarkerStyle.Circle
                        Chart2.Series(NodeSeriesName).MarkerSize = 4
                        Chart2.Series(NodeSeriesName).MarkerColor = Chart2.Series(NodeSeriesName).Color
                        Chart2.Series(NodeSeriesName).LegendText = SeriesName
                        Chart2.Series(NodeSeriesName).BorderWidth = 1
                        If tooltip_Status = True Then
                            Chart2.Series(NodeSeriesName).ToolTip = "#SER;" & "\n" & "#VALX{g}," & "\n" & "#VALY{F2}"
                        End If
                    Else
                        Chart2.Series(NodeSeriesName).Type = Dundas.Charting.WebControl.SeriesChartType.Line
                        Chart2.Series(NodeSeriesName).ShadowOffset = 0
                        Chart2.ChartAreas("Default").AxisX.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Days
                        Chart2.Series(NodeSeriesName).LegendText = SeriesName
                        Chart2.Series(NodeSeriesName).BorderWidth = 2
                        If tooltip_Status = True Then
                            Chart2.Series(NodeSeriesName).ToolTip = "#SER;" & "\n" & "#VALX{g}," & "\n" & "#VALY{F2}"
                        End If
                    End If

                    Chart2.Series(NodeSeriesName).XValueType = Dundas.Charting.WebControl.ChartValueTypes.DateTime
                    Reader.Close()
                    ptrSQLcmd = Nothing
                End If
            Next
            ptrSQLCon.Close()
        Catch Ex As Exception
            If ptrSQLCon IsNot Nothing Then
                ptrSQLCon.Close()
            End If
            globalObject.WriteToEventLog(Ex.Message, EventLogEntryType.Error)
            globalObject.Log(Ex.Message, "WGRWebApp", "Graph.aspx.vb")
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Reads Reading4 from WTRReadings, the table without the _EngValue suffix, into Chart4 under
    ''' series names shifted up by three. Every value is plotted as a whole number.
    ''' </summary>
    Private Sub AddNode_DS()
        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If
        Dim WGRDataConnectionString As String
        WGRDataConnectionString = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString()

        Dim SQL As String = ""
        Dim Iterator As Integer = 0
        Dim NodeIDList As List(Of Integer)
        NodeIDList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
        Dim NodeCount As Integer
        Dim NodeID As Integer
        Dim TotalRowCount As Integer
        TotalRowCount = GetTotalRowCount(NodeIDList, StartDT_TextBox.Text, EndDT_TextBox.Text)

        NodeCount = 0
        NodeID = 0
        Dim ptrSQLCon As SqlConnection = Nothing
        Dim ChartData As New Dictionary(Of DateTime, Double)
        Dim SeriesName As String = ""

        Try
            Dim SQL_NodeOrder As String = ""
            ptrSQLCon = New SqlClient.SqlConnection(WGRDataConnectionString)
            ptrSQLCon.Open()
            For NodeCount = 0 To NodeIDList.Count - 1
                NodeID = NodeIDList.Item(NodeCount)
                Dim HazardName As String
                Dim Units As String
                ' Units are looked up for the node ID plus three, matching the Chart4 series name
                ' offset.
                Units = globalObject.GetNodeIDUnits(NodeID + 3)
                Dim Deviceunits As String = ""
                Dim DeviceID As Integer
                DeviceID = Device_NodeID(NodeID)
                HazardName = "Door Switch"
                ' Node 5 gives "NodeID 8", the name Remove_Button_Click looks for in Chart4.
                Dim NodeSeriesName As String = "NodeID " & NodeID + 3
                If ContainsSeriesForChart4(NodeSeriesName) > -1 Then
                    Chart4.Series(NodeSeriesName).Enabled = True
                Else
                    SeriesName = NodeID & "-" & Device_Description(DeviceID)
                    NodeID = DeviceID
                    SQL = "Select NodeID, [TimeStamp],Reading4 from dbo.WTRReadings  where NodeID=" & NodeID & " and  [Timestamp] between @StartDT and @EndDT ORDER by NodeID ASC,[timestamp] DESC"
                    Dim ptrSQLCmd As New SqlCommand(SQL, ptrSQLCon)
                    ptrSQLCmd.Parameters.AddWithValue("@StartDT", StartDT_TextBox.Text)
                    ptrSQLCmd.Parameters.AddWithValue("@EndDT", EndDT_TextBox.Text)
                    Dim Reader As SqlClient.SqlDataReader = ptrSQLCmd.ExecuteReader()
                    Dim datetimeReading As DateTime
                    If Reader.HasRows = False Then
                        Reader.Close()
                        ptrSQLCmd = Nothing
                        Continue For
                    End If

                    Chart4.Series.Add(NodeSeriesName)
                    ' Reading is an Integer, so each raw value is rounded as it is assigned; VB
                    ' rounds halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
                    Dim Reading As Integer = 0

                    If TotalRowCount < 3000 Then
                        While Reader.Read()
                            datetimeReading = Reader(1)
                            Reading = Reader(2)
                            Chart4.Series(NodeSeriesName).Points.AddXY(datetimeReading, Reading)
                        End While
                    Else
                        ChartData.Clear()
                        While Reader.Read()

                            If Not ChartData.ContainsKey(Reader(1)) Then
                                ChartData.Add(Reader(1), Reader(2))
                            End If

                        End While
                        Dim deltaValue As Integer
                        ' Thinning for Chart4 also uses the device-ID delta.
                        deltaValue = globalObject.GetNodeIDDelta(NodeID)
                        Dim ChartDataCompressed As Dictionary(Of DateTime, Double)
                        ChartDataCompressed = globalObject.GetCompressedData(ChartData, deltaValue)

                        For Each keyValuePair As KeyValuePair(Of DateTime, Double) In ChartDataCompressed
                            datetimeReading = keyValuePair.Key
                            ' CInt rounds each compressed value the same way as the raw path.
                            Reading = CInt(keyValuePair.Value)
                            Chart4.Series(NodeSeriesName).Points.AddXY(datetimeReading, Reading)

                        Next
                    End If
                    Dim tooltip_Status As Boolean

                    tooltip_Status = Tooltip_CheckBox.Checked

                    If TotalRowCount < 3000 Then
                        Chart4.Series(NodeSeriesName).Type = Dundas.Charting.WebControl.SeriesChartType.Line
                        Chart4.Series(NodeSeriesName).ShadowOffset = 0
                        Chart4.ChartAreas("Default").AxisX.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Days
                        Chart4.Series(NodeSeriesName).MarkerStyle = Dundas.Charting.WebControl.MarkerStyle.Circle
                        Chart4.Series(NodeSeriesName).MarkerSize = 4
                        Chart4.Series(NodeSeriesName).MarkerColor = Chart4.Series(NodeSeriesName).Color
                        Chart4.Series(NodeSeriesName).LegendText = SeriesName
                        Chart4.Series(NodeSeriesName).BorderWidth = 1
                        If tooltip_Status = True Then
                            ' One decimal in the tooltip; since the points are whole numbers, the
                            ' decimal always shows as .0.
                            Chart4.Series(NodeSeriesName).ToolTip = "#SER;" & "\n" & "#VALX{g}," & "\n" & "#VALY{F1}"

                        End If
                    Else
                        Chart4.Series(NodeSeriesName).Type = Dundas.Charting.WebControl.SeriesChartType.Line
                        Chart4.Series(NodeSeriesName).ShadowOffset = 0
                        Chart4.ChartAreas("Default").AxisX.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Days
                        Chart4.Series(NodeSeriesName).LegendText = SeriesName
                        Chart4.Series(NodeSeriesName).BorderWidth = 2
                        If tooltip_Status = True Then
                            Chart4.Series(NodeSeriesName).ToolTip = "#SER;" & "\n" & "#VALX{g}," & "\n" & "#VALY{F1}"
                        End If
                    End If

                    Chart4.Series(NodeSeriesName).XValueType = Dundas.Charting.WebControl.ChartValueTypes.DateTime
                    Reader.Close()
                    ptrSQLCmd = Nothing
                End If
            Next
            ptrSQLCon.Close()
        Catch Ex As Exception
            If ptrSQLCon IsNot Nothing Then
                ptrSQLCon.Close()
            End If
            globalObject.WriteToEventLog(Ex.Message, EventLogEntryType.Error)
            globalObject.Log(Ex.Message, "WGRWebApp", "Graph_Freezer.aspx.vb")
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub

    ''' <summary>
    ''' Reads Reading5 from WTRReadings_EngValue into Chart3 under series names shifted up by two.
    ''' Its flow matches AddNode_CS1.
    ''' </summary>
    Private Sub AddNode_TC()

        If SelectedNodeID_TextBox.Text = "" Then
            Exit Sub
        End If
        Dim WGRDataConnectionString As String
        WGRDataConnectionString = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString()

        Dim SQL As String = ""
        Dim Iterator As Integer = 0
        Dim NodeIDList As List(Of Integer)
        NodeIDList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
        Dim NodeCount As Integer
        Dim NodeID As Integer
        Dim TotalRowCount As Integer
        TotalRowCount = GetTotalRowCount(NodeIDList, StartDT_TextBox.Text, EndDT_TextBox.Text)

        NodeCount = 0
        NodeID = 0
        Dim ptrSQLCon As SqlConnection = Nothing
        Dim ChartData As New Dictionary(Of DateTime, Double)
        Dim SeriesName As String = ""

        Try
            Dim SQL_NodeOrder As String = ""
            ptrSQLCon = New SqlClient.SqlConnection(WGRDataConnectionString)
            ptrSQLCon.Open()
            For NodeCount = 0 To NodeIDList.Count - 1
                NodeID = NodeIDList.Item(NodeCount)
                Dim HazardName As String
                Dim Units As String
                ' Units are looked up for the node ID plus two, matching the Chart3 series name
                ' offset.
                Units = globalObject.GetNodeIDUnits(NodeID + 2)
                Dim Deviceunits As String = ""
                Dim Deviceid As Integer
                Deviceid = Device_NodeID(NodeID)
                HazardName = "Freezer Temperature"
                ' Node 5 gives "NodeID 7", the name Remove_Button_Click looks for in Chart3.
                Dim NodeSeriesName As String = "NodeID " & NodeID + 2
                If ContainsSeriesForChart3(NodeSeriesName) > -1 Then
                    Chart3.Series(NodeSeriesName).Enabled = True
                Else
                    SeriesName = NodeID & "-" & Device_Description(Deviceid)
                    NodeID = Deviceid
                    SQL = "Select NodeID, [TimeStamp],Reading5 from dbo.WTRReadings_EngValue  where NodeID=" & NodeID & " and  [Timestamp] between @StartDT and @EndDT ORDER by NodeID ASC,[timestamp] DESC"
                    Dim ptrSQLcmd As New SqlCommand(SQL, ptrSQLCon)
                    ptrSQLcmd.Parameters.AddWithValue("@StartDT", StartDT_TextBox.Text)
                    ptrSQLcmd.Parameters.AddWithValue("@EndDT", EndDT_TextBox.Text)
                    Dim Reader As SqlClient.SqlDataReader = ptrSQLcmd.ExecuteReader()
                    Dim datetimeReading As DateTime
                    If Reader.HasRows = False Then
                        Reader.Close()
                        ptrSQLcmd = Nothing
                        Continue For
                    End If

                    Chart3.Series.Add(NodeSeriesName)
                    Dim Reading As Double = 0

                    If TotalRowCount < 3000 Then
                        While Reader.Read()
                            datetimeReading = Reader(1)
                            Reading = Reader(2)
                            Chart3.Series(NodeSeriesName).Points.AddXY(datetimeReading, Reading)
                        End While
                    Else
                        ChartData.Clear()
                        While Reader.Read()
                            If Not ChartData.ContainsKey(Reader(1)) Then
                                ChartData.Add(Reader(1), Reader(2))
                            End If
                        End While

                        Dim deltaValue As Integer

                        ' The delta lookup uses the device ID that replaced NodeID above.
                        deltaValue = globalObject.GetNodeIDDelta(NodeID)
                        Dim ChartDataCompressed As Dictionary(Of DateTime, Double)
                        ChartDataCompressed = globalObject.GetCompressedData(ChartData, deltaValue)

                        For Each keyValuePair As KeyValuePair(Of DateTime, Double) In ChartDataCompressed
                            datetimeReading = keyValuePair.Key
                            Reading = keyValuePair.Value
                            Chart3.Series(NodeSeriesName).Points.AddXY(datetimeReading, Reading)
                        Next
                    End If
                    Dim tooltip_Status As Boolean

                    tooltip_Status = Tooltip_CheckBox.Checked

                    If TotalRowCount < 3000 Then
                        Chart3.Series(NodeSeriesName).Type = Dundas.Charting.WebControl.SeriesChartType.Line
                        Chart3.Series(NodeSeriesName).ShadowOffset = 0
                        Chart3.ChartAreas("Default").AxisX.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Days
                        Chart3.Series(NodeSeriesName).MarkerStyle = Dundas.Charting.WebControl.MarkerStyle.Circle
                        Chart3.Series(NodeSeriesName).MarkerSize = 4
                        Chart3.Series(NodeSeriesName).MarkerColor = Chart3.Series(NodeSeriesName).Color
                        Chart3.Series(NodeSeriesName).LegendText = SeriesName
                        Chart3.Series(NodeSeriesName).BorderWidth = 1
                        If tooltip_Status = True Then
                            Chart3.Series(NodeSeriesName).ToolTip = "#SER;" & "\n" & "#VALX{g}," & "\n" & "#VALY{F1}"
                        End If
                    Else
                        Chart3.Series(NodeSeriesName).Type = Dundas.Charting.WebControl.SeriesChartType.Line
                        Chart3.Series(NodeSeriesName).ShadowOffset = 0
                        Chart3.ChartAreas("Default").AxisX.IntervalType = Dundas.Charting.WebControl.DateTimeIntervalType.Days
                        Chart3.Series(NodeSeriesName).LegendText = SeriesName
                        Chart3.Series(NodeSeriesName).BorderWidth = 2
                        If tooltip_Status = True Then
                            Chart3.Series(NodeSeriesName).ToolTip = "#SER;" & "\n" & "#VALX{g}," & "\n" & "#VALY{F1}"
                        End If
                    End If

                    Chart3.Series(NodeSeriesName).XValueType = Dundas.Charting.WebControl.ChartValueTypes.DateTime
                    Reader.Close()
                    ptrSQLcmd = Nothing
                End If
            Next
            ptrSQLCon.Close()
        Catch Ex As Exception
            If ptrSQLCon IsNot Nothing Then
                ptrSQLCon.Close()
            End If
            globalObject.WriteToEventLog(Ex.Message, EventLogEntryType.Error)
            globalObject.Log(Ex.Message, "WGRWebApp", "Graph_Freezer.aspx.vb")
            ErrorDisplay_Label.Text = globalObject.Error_Message
        End Try

    End Sub


    ''' <summary>
    ''' Returns the given node IDs ordered by their latest reading within the range, largest first.
    ''' A node with no reading in range is left out. If none of them has rows, the input list comes
    ''' back unchanged; on an error, whatever was read before the failure is returned.
    ''' </summary>
    Private Function NodeOrderlist(ByVal NodeIDListCol As List(Of Integer), ByVal stDatetime As String, ByVal edDatetime As String) As List(Of Integer)
        Dim SQL As String
        Dim Iterator As Integer = 0
        Dim sb As New System.Text.StringBuilder
        ' Joins the IDs with commas, so the list 3, 8, 12 becomes "3,8,12" for the IN clause.
        For Iterator = 0 To NodeIDListCol.Count - 1
            sb.Append(NodeIDListCol.Item(Iterator))
            If Iterator < NodeIDListCol.Count - 1 Then
                sb.Append(",")
            End If
        Next


        Dim WGRDataConnectionString As String
        WGRDataConnectionString = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString()

        Dim SQL_NodeOrder As String = ""
        Dim NodeList As New List(Of Integer)


        ' The batch first takes each node's latest timestamp in range into tmptable49, across all
        ' nodes. It then joins back to fetch the reading at that time and keeps only the listed
        ' nodes. tmptable49 is an ordinary table that is dropped and recreated on each call, so
        ' every caller of this query on that database uses the same one.
        SQL = "IF EXISTS(SELECT TABLE_NAME FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME = 'tmptable49') DROP TABLE tmptable49 SELECT NodeID, MAX([timestamp]) AS [timestamp] into [tmptable49] FROM wgrdata.dbo.Readings_Engvalue where timestamp between @StartDT and @EndDT Group BY NodeID select wgrdata.dbo.Readings_Engvalue.nodeid, tmptable49.timestamp, wgrdata.dbo.Readings_Engvalue.Reading from tmptable49 INNER join wgrdata.dbo.Readings_Engvalue ON wgrdata.dbo.Readings_Engvalue.nodeID = tmptable49.nodeid And wgrdata.dbo.Readings_Engvalue.timestamp=tmptable49.timestamp where Readings_Engvalue.NodeID in (" + sb.ToString + ")  order by Readings_Engvalue.Reading DESC "

        Try
            Using ptrSQLCon As New SqlClient.SqlConnection(WGRDataConnectionString)
                ptrSQLCon.Open()
                Dim ptrSQLcmd As New SqlCommand(SQL, ptrSQLCon)
                ptrSQLcmd.Parameters.AddWithValue("@StartDT", stDatetime)
                ptrSQLcmd.Parameters.AddWithValue("@EndDT", edDatetime)
                Dim Reader As SqlClient.SqlDataReader = ptrSQLcmd.ExecuteReader()
                If Not (Reader.HasRows) Then
                    ' Returning inside Using still disposes the connection.
                    Return NodeIDListCol
                End If

                While Reader.Read()
                    NodeList.Add(CInt(Reader.Item(0)))
                End While
                ptrSQLCon.Close()
            End Using
        Catch ex As Exception

            Dim globalObj As New CGlobal

            globalObj.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "WGRWebApp", "Graph.aspx.vb")
        End Try
        Return NodeList
    End Function

    ''' <summary>
    ''' Counts the readings of all listed nodes in range by reading every row on the client, then
    ''' returns that count. For example, 1500 rows for one node and 1600 for another return 3100.
    ''' </summary>
    Private Function GetTotalRowCount(ByVal NodeIDListCol As List(Of Integer), ByVal STDatetime As String, ByVal EndDatetime As String) As Integer
        Dim SQL As String
        Dim Iterator As Integer = 0
        Dim sb As New System.Text.StringBuilder
        For Iterator = 0 To NodeIDListCol.Count - 1
            sb.Append(NodeIDListCol.Item(Iterator))
            If Iterator < NodeIDListCol.Count - 1 Then
                sb.Append(",")
            End If
        Next
        Dim WGRDataConnectionString As String
        WGRDataConnectionString = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString()

        Dim SQL_NodeOrder As String = ""
        Dim NodeList As New List(Of Integer)


        ' An empty list produces "in()", which the server rejects; the Catch then logs it and the
        ' method returns 0.
        SQL = "SELECT [Data]  FROM [WGRData].[dbo].[Readings]  where NodeID in(" + sb.ToString + ") and timestamp between @StartDT and @EndDT"
        Try
            Using ptrSQLCon As New SqlClient.SqlConnection(WGRDataConnectionString)
                ptrSQLCon.Open()
                Dim ptrSQLcmd As New SqlCommand(SQL, ptrSQLCon)
                ptrSQLcmd.Parameters.AddWithValue("@StartDT", STDatetime)
                ptrSQLcmd.Parameters.AddWithValue("@EndDT", EndDatetime)
                Dim Reader As SqlClient.SqlDataReader = ptrSQLcmd.ExecuteReader()
                ' No rows returns 0, which sends every AddNode_* method down the raw plotting
                ' path.
                If Not (Reader.HasRows) Then
                    Return 0
                End If
                Iterator = 0
                While Reader.Read()
                    Iterator += 1
                End While
                ptrSQLCon.Close()
            End Using
        Catch ex As Exception
            Dim globalObj As New CGlobal
            globalObj.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "WGRWebApp", "Graph.aspx.vb")
        End Try
        ' After a failure partway through reading, the rows counted so far are returned.
        Return Iterator
    End Function

    ''' <summary>
    ''' Fills Device_NodeID for every settings row. Device_Description and the device list get only
    ''' rows whose DeviceID equals their NodeID. Page_Load calls it on every request so the
    ''' dictionaries exist before any handler runs.
    ''' </summary>
    Private Sub FillNodeList()
        ' On a postback the device list keeps its items and posted selection; only the dictionaries are filled again.
        If Not IsPostBack Then StartNodeID_DropDownList.Items.Clear()
        Dim WGRDataConnectionString As String
        WGRDataConnectionString = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString()

        Dim SQL As String = ""
        Dim name As String
        name = ""
        ' DISTINCT applies to the three columns together, so one NodeID can still appear twice if
        ' its DeviceID or description differ between rows.
        SQL = "SELECT distinct [DeviceID],[description],[NodeID] FROM [WGRData].[dbo].[Nodesettings]"

        Try
            Using ptrSQLCon As New SqlClient.SqlConnection(WGRDataConnectionString)
                ptrSQLCon.Open()
                Dim ptrSQLcmd As New SqlCommand(SQL, ptrSQLCon)
                Dim Reader As SqlClient.SqlDataReader = ptrSQLcmd.ExecuteReader()
                If Not (Reader.HasRows) Then
                    ' Exit Sub inside Using still disposes the connection, leaving both
                    ' dictionaries empty.
                    Exit Sub
                End If

                While Reader.Read()
                    ' Compares the two column values late-bound. A row such as DeviceID 4, NodeID
                    ' 4 is listed as "4-description", while DeviceID 4 with NodeID 5 only goes
                    ' into Device_NodeID.
                    If Reader(0) = Reader(2) Then
                        name = Reader(0) & "-" & Reader(1)
                        If Not IsPostBack Then StartNodeID_DropDownList.Items.Add(name)
                        ' Add raises on a repeated key. A second row for the same DeviceID or
                        ' NodeID stops the read there, the Catch logs it, and the entries added so
                        ' far stay.
                        Device_Description.Add(Reader.Item(0), Reader.Item(1))
                    End If
                    Device_NodeID.Add(Reader.Item(2), Reader.Item(0))
                End While
                ptrSQLCon.Close()
            End Using
        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "WGRWebApp", "Graph.aspx.vb")
        End Try

    End Sub

    ''' <summary>
    ''' Linear search by exact series name. It returns the index, which RemoveAt needs, or -1 when
    ''' no series matches.
    ''' </summary>
    Private Function ContainsSeriesForChart1(ByVal SeriesName As String) As Integer
        Dim i As Integer
        For i = 0 To Chart1.Series.Count - 1
            If Chart1.Series(i).Name = SeriesName Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Same search over Chart2, whose names carry the node ID plus one.
    ''' </summary>
    Private Function ContainsSeriesForChart2(ByVal SeriesName As String) As Integer
        Dim i As Integer
        For i = 0 To Chart2.Series.Count - 1
            If Chart2.Series(i).Name = SeriesName Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Same search over Chart3, whose names carry the node ID plus two.
    ''' </summary>
    Private Function ContainsSeriesForChart3(ByVal SeriesName As String) As Integer
        Dim i As Integer
        For i = 0 To Chart3.Series.Count - 1
            If Chart3.Series(i).Name = SeriesName Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Same search over Chart4, whose names carry the node ID plus three.
    ''' </summary>
    Private Function ContainsSeriesForChart4(ByVal SeriesName As String) As Integer
        Dim i As Integer
        For i = 0 To Chart4.Series.Count - 1
            If Chart4.Series(i).Name = SeriesName Then
                Return i
            End If
        Next
        Return -1
    End Function


    ''' <summary>
    ''' Removes only the series belonging to the IDs currently in the selection box, then resets
    ''' each chart's point readout. The selection text itself is left as it is.
    ''' </summary>
    Protected Sub Remove_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Remove_Button.Click
        globalObject.Log("Enter Remove_Button_Click()", "WGRWebApp", "Graph.aspx.vb")

        Dim NodeList As List(Of Integer)
        NodeList = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)

        Dim i As Integer
        Dim j As Integer
        Dim SeriesName As String = ""
        Dim SeriesIndex As Integer = -1

        For i = 0 To NodeList.Count - 1
            j = NodeList.Item(i)
            ' Chart1 series carry the plain node ID, so node 5 is "NodeID 5" here.
            SeriesName = "NodeID " & j
            SeriesIndex = ContainsSeriesForChart1(SeriesName)
            If (SeriesIndex > -1) Then
                Chart1.Series.RemoveAt(SeriesIndex)
            End If
            ' Chart2 to Chart4 name their series NodeID+1 to NodeID+3 (AddNode_CS2, AddNode_TC, AddNode_DS).
            SeriesIndex = ContainsSeriesForChart2("NodeID " & j + 1)
            If (SeriesIndex > -1) Then
                Chart2.Series.RemoveAt(SeriesIndex)
            End If
            SeriesIndex = ContainsSeriesForChart3("NodeID " & j + 2)
            If (SeriesIndex > -1) Then
                Chart3.Series.RemoveAt(SeriesIndex)
            End If
            SeriesIndex = ContainsSeriesForChart4("NodeID " & j + 3)
            If (SeriesIndex > -1) Then
                Chart4.Series.RemoveAt(SeriesIndex)
            End If
            SeriesName = ""
            SeriesIndex = -1
        Next
        ' Clears the readout that Chart1_Click writes, on all four charts.
        Chart1.Titles("Title2").Text = "Selected Data Point=None"
        Chart2.Titles("Title2").Text = "Selected Data Point=None"
        Chart3.Titles("Title2").Text = "Selected Data Point=None"
        Chart4.Titles("Title2").Text = "Selected Data Point=None"

        globalObject.Log("Exit Remove_Button_Click()", "WGRWebApp", "Graph_Freezer.aspx.vb")
    End Sub

    ''' <summary>
    ''' The For bound is read once, at the start of each loop. With three series, RemoveAt(0) runs
    ''' three times and empties the chart; index 0 is used because the remaining series shift down
    ''' after each removal.
    ''' </summary>
    Private Sub ClearAllGraph()
        Dim i As Integer
        For i = 0 To Chart1.Series.Count - 1
            Chart1.Series.RemoveAt(0)
        Next
        For i = 0 To Chart2.Series.Count - 1
            Chart2.Series.RemoveAt(0)
        Next
        For i = 0 To Chart3.Series.Count - 1
            Chart3.Series.RemoveAt(0)
        Next
        For i = 0 To Chart4.Series.Count - 1
            Chart4.Series.RemoveAt(0)
        Next
    End Sub
    ''' <summary>
    ''' Only enables or disables the limit boxes. Page_Load has already applied the posted checkbox
    ''' state to the Y axes before this handler runs.
    ''' </summary>
    Protected Sub AutoScale_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AutoScale_CheckBox.CheckedChanged
        globalObject.Log("Enter AutoScale_CheckBox_CheckedChanged()", "WGRWebApp", "Graph.aspx.vb")
        If AutoScale_CheckBox.Checked Then
            Max_TextBox.Enabled = False
            Min_TextBox.Enabled = False
        Else
            Max_TextBox.Enabled = True
            Min_TextBox.Enabled = True
        End If
        globalObject.Log("Exit AutoScale_CheckBox_CheckedChanged()", "WGRWebApp", "Graph.aspx.vb")
    End Sub

    ''' <summary>
    ''' Builds a comma list of every device in the dropdown from the text before each item's first
    ''' hyphen: items "3-Freezer" and "8-Cold" give "3,8". The dropdown must hold at least one item,
    ''' since Items(0) is read first.
    ''' </summary>
    Protected Sub AllNodes_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles AllNodes_CheckBox.CheckedChanged
        globalObject.Log("Enter AllNodes_CheckBox_CheckedChanged()", "WGRWebApp", "Graph.aspx.vb")
        If AllNodes_CheckBox.Checked Then
            SelectedNodeID_TextBox.Text = ""
            Dim NodeStr As String = ""
            Dim Iterator As Integer

            NodeStr = StartNodeID_DropDownList.Items(0).Text.Split("-"c)(0)

            For Iterator = 1 To StartNodeID_DropDownList.Items.Count - 1
                NodeStr = NodeStr + "," + StartNodeID_DropDownList.Items(Iterator).Text.Split("-"c)(0)
            Next
            SelectedNodeID_TextBox.Text = NodeStr

        Else
            ' Unchecking empties the selection, so the next Add or Update draws nothing.
            SelectedNodeID_TextBox.Text = ""

        End If
        globalObject.Log("Exit AllNodes_CheckBox_CheckedChanged()", "WGRWebApp", "Graph.aspx.vb")
    End Sub

    Protected Sub ResetZoom_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles ResetZoom_Button.Click
        ResetGraph()
    End Sub

    ''' <summary>
    ''' NaN for both position and size returns each axis view to the full data range, which cancels
    ''' any AJAX zoom on all four charts.
    ''' </summary>
    Private Sub ResetGraph()
        Chart1.ChartAreas("Default").AxisX.View.Position = Double.NaN
        Chart1.ChartAreas("Default").AxisX.View.Size = Double.NaN
        Chart1.ChartAreas("Default").AxisY.View.Position = Double.NaN
        Chart1.ChartAreas("Default").AxisY.View.Size = Double.NaN

        Chart2.ChartAreas("Default").AxisX.View.Position = Double.NaN
        Chart2.ChartAreas("Default").AxisX.View.Size = Double.NaN
        Chart2.ChartAreas("Default").AxisY.View.Position = Double.NaN
        Chart2.ChartAreas("Default").AxisY.View.Size = Double.NaN

        Chart3.ChartAreas("Default").AxisX.View.Position = Double.NaN
        Chart3.ChartAreas("Default").AxisX.View.Size = Double.NaN
        Chart3.ChartAreas("Default").AxisY.View.Position = Double.NaN
        Chart3.ChartAreas("Default").AxisY.View.Size = Double.NaN

        Chart4.ChartAreas("Default").AxisX.View.Position = Double.NaN
        Chart4.ChartAreas("Default").AxisX.View.Size = Double.NaN
        Chart4.ChartAreas("Default").AxisY.View.Position = Double.NaN
        Chart4.ChartAreas("Default").AxisY.View.Size = Double.NaN
    End Sub

    ''' <summary>
    ''' Appends the chosen device's ID to the selection without checking for repeats: "3" plus
    ''' "8-Cold" becomes "3,8".
    ''' </summary>
    Protected Sub AddNode_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles AddNode_Button.Click
        If SelectedNodeID_TextBox.Text <> "" Then
            SelectedNodeID_TextBox.Text = SelectedNodeID_TextBox.Text & "," & StartNodeID_DropDownList.Text.Split("-"c)(0)
        Else
            SelectedNodeID_TextBox.Text = StartNodeID_DropDownList.Text.Split("-"c)(0)
        End If
    End Sub

    ''' <summary>
    ''' Shows the clicked point's series name, time and value in Chart1's second title.
    ''' </summary>
    Protected Sub Chart1_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles Chart1.Click
        Dim result As HitTestResult = Chart1.HitTest(e.X, e.Y)
        ' PointIndex -1 means the click did not land on a data point.
        If Not (result Is Nothing) And result.PointIndex <> -1 Then
            Dim xvalue As DateTime = New DateTime
            If Not (result.Series Is Nothing) Then
                Dim dp As DataPoint = result.Series.Points(result.PointIndex)
                If dp IsNot Nothing Then
                    ' DateTime X values are stored as OLE Automation dates, so FromOADate turns
                    ' the double back into a time; a fractional part of .5 is noon.
                    xvalue = DateTime.FromOADate(dp.XValue)
                    Dim YValue As Double = dp.YValues(0)
                    ' The value is formatted with two decimals and thousands separators, so 1234.5
                    ' shows as 1,234.50.
                    Chart1.Titles("Title2").Text = "Selected Data Point=" & result.Series.Name & ";" & xvalue.ToString() & "; " & String.Format("{0:n2}", YValue)
                End If
            End If
        Else
            Chart1.Titles("Title2").Text = "Selected Data Point= None"
        End If


    End Sub
    ''' <summary>
    ''' Reloads all four charts for the current range and selection without calling ResetGraph, so
    ''' any zoom on the axes stays as it was.
    ''' </summary>
    Protected Sub Update_Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Update_Button.Click
        globalObject.Log("Enter Update_Button_Click()", "WGRWebApp", "Graph.aspx.vb")
        ClearAllGraph()
        AddNode()
        globalObject.Log("Exit Update_Button_Click()", "WGRWebApp", "Graph.aspx.vb")
    End Sub
    ''' <summary>
    ''' Tooltips are set only when series are built, so a change to this box takes effect by
    ''' clearing and reloading every series.
    ''' </summary>
    Protected Sub Tooltip_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Tooltip_CheckBox.CheckedChanged
        globalObject.Log("Enter Tooltip_CheckBox_CheckedChanged()", "WGRWebApp", "Graph.aspx.vb")
        ClearAllGraph()
        AddNode()
        globalObject.Log("Exit Tooltip_CheckBox_CheckedChanged()", "WGRWebApp", "Graph.aspx.vb")
    End Sub
    ''' <summary>
    ''' Page_Load has already set the Y cursor from the posted state; this handler reloads the
    ''' series as the other refresh handlers do.
    ''' </summary>
    Protected Sub YAXISZOOM_CheckBox_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles YAXISZOOM_CheckBox.CheckedChanged
        globalObject.Log("Enter YAXISZOOM_CheckBox_CheckedChanged()", "WGRWebApp", "Graph.aspx.vb")
        ClearAllGraph()
        AddNode()
        globalObject.Log("Exit YAXISZOOM_CheckBox_CheckedChanged()", "WGRWebApp", "Graph.aspx.vb")
    End Sub
    ''' <summary>
    ''' Only records the entry in the log.
    ''' </summary>
    Protected Sub Page_LoadComplete(sender As Object, e As EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "WGRWebApp", "Graph.aspx.vb")

    End Sub

    ''' <summary>
    ''' Stops early when the dropdown has no selected text.
    ''' </summary>
    Protected Sub StartNodeID_DropDownList_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles StartNodeID_DropDownList.SelectedIndexChanged


        If StartNodeID_DropDownList.Text = "" Then
            Exit Sub
        End If

        Dim SelectedNodeID As String
        ' Takes the text before the first hyphen: "12-Freezer" gives "12".
        SelectedNodeID = StartNodeID_DropDownList.Text.Split("-"c)(0)

    End Sub

    ''' <summary>
    ''' Looks up the node rows of one device in Nodesettings.
    ''' </summary>
    Private Sub UpdateChannelList(ByVal DeviceID As String)

        Dim WGRDataConnectionString As String
        WGRDataConnectionString = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString()

        Dim SQL As String = ""
        Dim name As String
        name = ""
        SQL = "SELECT distinct [NodeID],[description] FROM [WGRData].[dbo].[Nodesettings] where DeviceID=@DeviceID"

        Try
            Using ptrSQLCon As New SqlClient.SqlConnection(WGRDataConnectionString)
                ptrSQLCon.Open()
                Dim ptrSQLcmd As New SqlCommand(SQL, ptrSQLCon)
                ' DeviceID is sent as a string parameter and compared against the DeviceID column
                ' on the server.
                ptrSQLcmd.Parameters.AddWithValue("@DeviceID", DeviceID)
                Dim Reader As SqlClient.SqlDataReader = ptrSQLcmd.ExecuteReader()
                If Not (Reader.HasRows) Then
                    Exit Sub
                End If

                ' Each row overwrites name, so after the loop it holds the last row's
                ' "NodeID-description" text.
                While Reader.Read()
                    name = Reader(0) & "-" & Reader(1)
                End While
                ptrSQLCon.Close()
            End Using
        Catch ex As Exception
            globalObject.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            ErrorDisplay_Label.Text = globalObject.Error_Message
            globalObject.Log(ex.Message, "WGRWebApp", "Graph.aspx.vb")
        End Try

    End Sub


End Class
