' Shows battery nodes in drop-down lists and plots the most recent reading of each chosen node on
' three charts. On every load, FillNodeList reads node IDs and descriptions from Nodesettings. It
' keeps the rows that contain "BAT", adds them to the battery list, and splits their descriptions
' into bank and string choices. Pressing Show clears all three charts and resets Chart1's view. It
' then runs three near-identical routines that turn SelectedNodeID_TextBox into node IDs, fetch
' each node's latest WTRReadings row, and plot Reading1, Reading3 and Reading2 on Chart1, Chart3
' and Chart2. NodeDescList carries the matching descriptions from FillNodeList's read loop to its
' split loop.
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.Configuration

Partial Class Graph_UPS_Latest
    Inherits System.Web.UI.Page

    Dim NodeDescList As New List(Of String) 'Contains the Node Description List
    Private globalObject As New CGlobal 'Reads the entered node list (GetNodeList)

    ''' <summary>
    ''' Page_Load calls FillNodeList on every request, postbacks included, so the lists are filled
    ''' again each time the page loads.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        FillNodeList()


    End Sub

    ''' <summary>
    ''' Fills the three drop-down lists in two passes: first it reads the node rows, then it splits
    ''' the kept descriptions. Any exception ends both passes silently, and whatever was added
    ''' before the exception stays in the lists.
    ''' </summary>
    Private Sub FillNodeList()

        Dim SqlConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString
        Dim NodeDescription As String = ""
        Dim sql As String

        sql = ""
        sql = "SELECT [NodeID],[description] FROM [WGRData].[dbo].[Nodesettings]"
        Try
            Using SqlConnection As New SqlConnection(SqlConnectionString)
                SqlConnection.Open()
                Dim myCommand As SqlCommand = New SqlCommand(sql, SqlConnection)
                Dim myDataReader As SqlDataReader
                myDataReader = myCommand.ExecuteReader()
                ' With no rows, the Return leaves through the Using block, which disposes the
                ' connection, and all three lists stay unfilled.
                If Not myDataReader.HasRows Then
                    Return
                End If
                While myDataReader.Read()
                    NodeDescription = myDataReader(0) & "-" & myDataReader(1)
                    ' The filter tests the combined "ID-description" text, so "BAT" may match in
                    ' either part, but only the description goes into NodeDescList.
                    If NodeDescription.Contains("BAT") Then
                        Battery_DropDownList.Items.Add(NodeDescription)
                        NodeDescList.Add(myDataReader(1))
                    End If
                End While
                SqlConnection.Close()
            End Using
            ' Each kept description is split on underscores: "B1_S2_x" gives "B1" for the bank
            ' list and "S2" for the string list.
            For i = 0 To NodeDescList.Count - 1
                Dim NodeDescStr As String = NodeDescList(i)
                Dim tmparrList As String() = NodeDescStr.Split("_")
                Dim Banktmplistitem As ListItem = New ListItem(tmparrList(0))
                ' ListItemCollection.Contains compares both text and value, and New ListItem(text)
                ' and Items.Add(text) both set the value equal to the text, so each bank name is
                ' added once.
                If Not Bank_DropDownList.Items.Contains(Banktmplistitem) Then
                    Bank_DropDownList.Items.Add(tmparrList(0))
                End If
                ' A description with no underscore has no index 1, so the exception jumps to the
                ' Catch and the remaining descriptions are skipped.
                Dim Stringtmplistitem As ListItem = New ListItem(tmparrList(1))
                If Not String_DropDownList.Items.Contains(Stringtmplistitem) Then
                    String_DropDownList.Items.Add(tmparrList(1))
                End If
            Next

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Plots Reading1 from each listed node's newest row on Chart1, as one series per node. The
    ''' list of integer IDs comes from globalObject.GetNodeList applied to the text box.
    ''' </summary>
    Private Sub AddNodeVoltage()


        Dim SqlConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString
        Dim mysqlstringtmp As String = ""
        Dim tmptimeint As Integer = 0
        Dim nodelist As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim CurrentSQLConnection As SqlConnection = Nothing
        Dim tempcummdt As New Dictionary(Of DateTime, Double)


        Try
            Dim tmpString As String = ""
            CurrentSQLConnection = New SqlConnection(SqlConnectionString)
            CurrentSQLConnection.Open()

            ' One connection serves every node's query, and each node runs its own query.
            For i = 0 To nodelist.Count - 1

                j = nodelist(i)
                tmpString = ""
                ' tmptableUPS1 is a derived table of every node's latest timestamp, built within
                ' the query itself, so no other request can drop or rebuild it while the join picks
                ' out node j.
                mysqlstringtmp = "Select WTRReadings.NodeID, WTRReadings.TimeStamp, WTRReadings.Reading1, Nodesettings.Description "
                mysqlstringtmp = mysqlstringtmp & "from (SELECT     NodeID, MAX([timestamp]) AS [TimeStamp] FROM dbo.WTRReadings GROUP BY NodeID) tmptableUPS1 INNER JOIN dbo.WTRReadings ON dbo.WTRReadings.NodeID = tmptableUPS1.NodeID"
                ' j is an Integer taken from nodelist and appended as the filter value, so every
                ' query is limited to one NodeID.
                mysqlstringtmp = mysqlstringtmp & " and dbo.WTRReadings.TimeStamp = tmptableUPS1.timestamp LEFT JOIN Nodesettings on Nodesettings.NodeID=tmptableUPS1.NodeID where WTRReadings.NodeID=" & j
                Dim seriesinchartstring As String = "NodeID " & j
                Dim myCommand As SqlCommand = New SqlCommand(mysqlstringtmp, CurrentSQLConnection)
                Dim myDataReader As SqlDataReader
                myDataReader = myCommand.ExecuteReader()
                ' A node with no readings gets no series at all. The reader is closed first
                ' because the shared connection can hold only one open reader before the next
                ' ExecuteReader.
                If Not myDataReader.HasRows Then
                    myDataReader.Close()
                    myCommand = Nothing
                    Continue For
                End If
                ' The series is named "NodeID " & j and then looked up by that name in the lines
                ' below.
                Chart1.Series.Add(seriesinchartstring)
                Dim PointNodeID As Integer = 0
                Dim PointReading As Double = 0
                tmptimeint = 100

                ' Several rows can arrive when readings share the maximum timestamp, and each row
                ' becomes a point. The legend uses the description from the last non-null row.
                While myDataReader.Read()
                    If Not IsDBNull(myDataReader(3)) Then
                        tmpString = CStr(myDataReader(3))
                    End If
                    ' X is the node ID, not the time, so each node is one point at its own ID.
                    PointNodeID = myDataReader(0)
                    PointReading = myDataReader(2)
                    Chart1.Series(seriesinchartstring).Points.AddXY(PointNodeID, PointReading)
                End While

                Dim dispOpt As Boolean = True
                Chart1.Series(seriesinchartstring).Type = CType(8, Dundas.Charting.WebControl.SeriesChartType)
                ' For node 12 described as "B1_S2", the legend reads "12-B1_S2"; with no
                ' description it reads "12-".
                Chart1.Series(seriesinchartstring).LegendText = j & "-" & tmpString
                Chart1.Series(seriesinchartstring).BorderWidth = 1
                If dispOpt Then
                    ' The tooltip shows the series name, the X value in general format and the Y
                    ' value with one decimal.
                    Chart1.Series(seriesinchartstring).ToolTip = "#SER;\n#VALX{g},\n#VALY{F1}"
                End If


                ' Closing the reader here frees the connection for the next node's query.
                myDataReader.Close()
                myCommand = Nothing

            Next

            CurrentSQLConnection.Close()

        Catch ex As Exception
            ' After a failure, the series already added stay on Chart1, and the remaining nodes
            ' are not queried.
            If CurrentSQLConnection IsNot Nothing Then
                CurrentSQLConnection.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same steps as AddNodeVoltage but plots Reading2 on Chart2.
    ''' </summary>
    Private Sub AddNodeTemperature()


        Dim SqlConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString
        Dim mysqlstringtmp As String = ""
        Dim tmptimeint As Integer = 0
        Dim nodelist As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim CurrentSQLConnection As SqlConnection = Nothing
        Dim tempcummdt As New Dictionary(Of DateTime, Double)


        Try
            Dim tmpString As String = ""
            CurrentSQLConnection = New SqlConnection(SqlConnectionString)
            CurrentSQLConnection.Open()

            For i = 0 To nodelist.Count - 1

                j = nodelist(i)
                tmpString = ""
                mysqlstringtmp = "Select WTRReadings.NodeID, WTRReadings.TimeStamp, WTRReadings.Reading2, Nodesettings.Description "
                mysqlstringtmp = mysqlstringtmp & "from (SELECT     NodeID, MAX([timestamp]) AS [TimeStamp] FROM dbo.WTRReadings GROUP BY NodeID) tmptableUPS1 INNER JOIN dbo.WTRReadings ON dbo.WTRReadings.NodeID = tmptableUPS1.NodeID"
                mysqlstringtmp = mysqlstringtmp & " and dbo.WTRReadings.TimeStamp = tmptableUPS1.timestamp LEFT JOIN Nodesettings on Nodesettings.NodeID=tmptableUPS1.NodeID where WTRReadings.NodeID=" & j
                Dim seriesinchartstring As String = "NodeID " & j
                Dim myCommand As SqlCommand = New SqlCommand(mysqlstringtmp, CurrentSQLConnection)
                Dim myDataReader As SqlDataReader
                myDataReader = myCommand.ExecuteReader()
                If Not myDataReader.HasRows Then
                    myDataReader.Close()
                    myCommand = Nothing
                    Continue For
                End If
                Chart2.Series.Add(seriesinchartstring)
                Dim PointNodeID As Integer = 0
                Dim PointReading As Double = 0
                tmptimeint = 100

                While myDataReader.Read()
                    If Not IsDBNull(myDataReader(3)) Then
                        tmpString = CStr(myDataReader(3))
                    End If
                    PointNodeID = myDataReader(0)
                    PointReading = myDataReader(2)
                    Chart2.Series(seriesinchartstring).Points.AddXY(PointNodeID, PointReading)
                End While

                Dim dispOpt As Boolean = True
                Chart2.Series(seriesinchartstring).Type = CType(8, Dundas.Charting.WebControl.SeriesChartType)
                Chart2.Series(seriesinchartstring).LegendText = j & "-" & tmpString
                Chart2.Series(seriesinchartstring).BorderWidth = 1
                If dispOpt Then
                    Chart2.Series(seriesinchartstring).ToolTip = "#SER;\n#VALX{g},\n#VALY{F1}"
                End If


                myDataReader.Close()
                myCommand = Nothing

            Next


            CurrentSQLConnection.Close()

        Catch ex As Exception
            If CurrentSQLConnection IsNot Nothing Then
                CurrentSQLConnection.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same steps as AddNodeVoltage but plots Reading3 on Chart3.
    ''' </summary>
    Private Sub AddNodeResistance()


        Dim SqlConnectionString As String = System.Configuration.ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString
        Dim mysqlstringtmp As String = ""
        Dim tmptimeint As Integer = 0
        Dim nodelist As List(Of Integer) = globalObject.GetNodeList(SelectedNodeID_TextBox.Text)
        Dim i As Integer = 0
        Dim j As Integer = 0
        Dim CurrentSQLConnection As SqlConnection = Nothing
        Dim tempcummdt As New Dictionary(Of DateTime, Double)


        Try
            Dim tmpString As String = ""
            CurrentSQLConnection = New SqlConnection(SqlConnectionString)
            CurrentSQLConnection.Open()

            For i = 0 To nodelist.Count - 1

                j = nodelist(i)
                tmpString = ""
                mysqlstringtmp = "Select WTRReadings.NodeID, WTRReadings.TimeStamp, WTRReadings.Reading3, Nodesettings.Description "
                mysqlstringtmp = mysqlstringtmp & "from (SELECT     NodeID, MAX([timestamp]) AS [TimeStamp] FROM dbo.WTRReadings GROUP BY NodeID) tmptableUPS1 INNER JOIN dbo.WTRReadings ON dbo.WTRReadings.NodeID = tmptableUPS1.NodeID"
                mysqlstringtmp = mysqlstringtmp & " and dbo.WTRReadings.TimeStamp = tmptableUPS1.timestamp LEFT JOIN Nodesettings on Nodesettings.NodeID=tmptableUPS1.NodeID where WTRReadings.NodeID=" & j
                Dim seriesinchartstring As String = "NodeID " & j
                Dim myCommand As SqlCommand = New SqlCommand(mysqlstringtmp, CurrentSQLConnection)
                Dim myDataReader As SqlDataReader
                myDataReader = myCommand.ExecuteReader()
                If Not myDataReader.HasRows Then
                    myDataReader.Close()
                    myCommand = Nothing
                    Continue For
                End If
                Chart3.Series.Add(seriesinchartstring)
                Dim PointNodeID As Integer = 0
                Dim PointReading As Double = 0
                tmptimeint = 100

                While myDataReader.Read()
                    If Not IsDBNull(myDataReader(3)) Then
                        tmpString = CStr(myDataReader(3))
                    End If
                    PointNodeID = myDataReader(0)
                    PointReading = myDataReader(2)
                    Chart3.Series(seriesinchartstring).Points.AddXY(PointNodeID, PointReading)
                End While

                Dim dispOpt As Boolean = True
                ' tmptimeint is set to 100 for each plotted node, so this block runs for every
                ' series.
                If tmptimeint < 3000 Then
                    Chart3.Series(seriesinchartstring).Type = CType(8, Dundas.Charting.WebControl.SeriesChartType)
                    Chart3.Series(seriesinchartstring).LegendText = j & "-" & tmpString
                    Chart3.Series(seriesinchartstring).BorderWidth = 1
                    If dispOpt Then
                        Chart3.Series(seriesinchartstring).ToolTip = "#SER;\n#VALX{g},\n#VALY{F1}"
                    End If
                End If


                myDataReader.Close()
                myCommand = Nothing

            Next


            CurrentSQLConnection.Close()

        Catch ex As Exception
            If CurrentSQLConnection IsNot Nothing Then
                CurrentSQLConnection.Close()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Each routine after ResetGraph opens its own connection and parses the text box again. A
    ''' failure in one leaves the other charts to be filled.
    ''' </summary>
    Protected Sub Show_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Show_Button.Click
        ' All three charts are cleared; only Chart1 has its view reset here.
        ClearAllGraph()
        ResetGraph()
        AddNodeVoltage()
        AddNodeResistance()
        AddNodeTemperature()
    End Sub

    Private Sub ClearAllGraph()
        ' The upper bound is fixed when the loop starts, so removing index 0 that many times
        ' empties the collection.
        For i = 0 To Chart1.Series.Count - 1
            Chart1.Series.RemoveAt(0)
        Next
        For i = 0 To Chart2.Series.Count - 1
            Chart2.Series.RemoveAt(0)
        Next
        For i = 0 To Chart3.Series.Count - 1
            Chart3.Series.RemoveAt(0)
        Next
    End Sub

    Private Sub ResetGraph()
        ' NaN clears any zoom or scroll position, so both axes show their full range on the next
        ' render.
        Chart1.ChartAreas("Default").AxisX.View.Position = Double.NaN
        Chart1.ChartAreas("Default").AxisX.View.Size = Double.NaN

        Chart1.ChartAreas("Default").AxisY.View.Position = Double.NaN
        Chart1.ChartAreas("Default").AxisY.View.Size = Double.NaN
    End Sub

End Class
