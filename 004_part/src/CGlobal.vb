Imports System.Configuration
Imports System.Data.SqlClient
Imports System.IO
Imports System.Web.Hosting

''' <summary>
''' The pages' shared helper: the log file, the event log and its error text, node lists from text
''' and from Nodesettings, node settings, and compression of chart data. The database members read
''' WGRDataConnectionString.
''' </summary>
Public Class CGlobal

    Dim ReadingNodeIDs As List(Of Integer) = Nothing 'Contains the NodeIDs that have readings

    Public Structure NodeInfo
        Dim NodeID As Integer
        Dim Precision As Integer
        Dim NodeDetail As String
        Dim NodeConfigDetail As String
        Dim MinValue As Double
        Dim MaxValue As Double
    End Structure

    ''' <summary>
    ''' The same text for every instance: the details of a failure are in the event log and the log
    ''' file, whichever instance wrote them.
    ''' </summary>
    Public ReadOnly Property Error_Message As String
        Get
            Return "An error occurred; the details are in the event log."
        End Get
    End Property

    ''' <summary>
    ''' Appends one tab-separated line (time, app, file, message) to the file that the LogFilePath
    ''' setting names, an application-relative path such as "~/WGRWebApp.log".
    ''' </summary>
    Public Sub Log(ByVal Message As String, ByVal AppName As String, ByVal FileName As String)
        File.AppendAllText(HostingEnvironment.MapPath(ConfigurationManager.AppSettings("LogFilePath")), _
            Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & AppName & vbTab & FileName & vbTab & Message & vbNewLine)
    End Sub

    ''' <summary>
    ''' Writes an entry under the source that the EventLogSource setting names.
    ''' </summary>
    Public Sub WriteToEventLog(ByVal Message As String, ByVal EntryType As EventLogEntryType)
        EventLog.WriteEntry(ConfigurationManager.AppSettings("EventLogSource"), Message, EntryType)
    End Sub

    ''' <summary>
    ''' Takes comma-separated IDs and "start-end" ranges, e.g. "3,10-12,3" gives 3 then the reading
    ''' IDs from 10 to 12, with the second 3 dropped. An empty string gives an empty list; any part
    ''' that is not a number, such as a negative ID or a range with no end, makes the whole result
    ''' Nothing.
    ''' </summary>
    Public Function GetNodeList(NodeString As String) As List(Of Integer)
        Dim SelectedNodeIDList As New List(Of Integer)
        Try
            If NodeString.Contains(",") Then
                Dim StringWithComma As String() = NodeString.Split(",")
                Dim i As Integer = 0
                For i = 0 To StringWithComma.Length - 1
                    If StringWithComma(i).Contains("-") Then
                        Dim arrangelist As String() = StringWithComma(i).Split("-")
                        ' Only the first two parts are used, so "1-5-9" is the range 1 to 5; a
                        ' start above the end adds nothing.
                        AddNodeRange(SelectedNodeIDList, CInt(arrangelist(0)), CInt(arrangelist(1)))
                    ElseIf Not StringWithComma(i) = "" Then
                        If Not SelectedNodeIDList.Contains(CInt(StringWithComma(i))) Then SelectedNodeIDList.Add(CInt(StringWithComma(i)))
                    End If
                Next
            ElseIf NodeString.Contains("-") Then
                Dim arrangelist As String() = NodeString.Split("-")
                AddNodeRange(SelectedNodeIDList, CInt(arrangelist(0)), CInt(arrangelist(1)))
            ElseIf Not NodeString = "" Then
                ' A lone ID is added whether or not it has readings; the chart methods then skip
                ' it.
                SelectedNodeIDList.Add(CInt(NodeString))
            End If
        Catch ex As Exception
            Return Nothing
        End Try

        Return SelectedNodeIDList
    End Function

    ''' <summary>
    ''' A range only admits node IDs that have at least one reading, so "5-8" with readings for 5
    ''' and 7 adds just 5 and 7. The work depends on how many reading IDs exist, not on how wide the
    ''' range is.
    ''' </summary>
    Private Sub AddNodeRange(ByVal SelectedNodeIDList As List(Of Integer), ByVal RangeStart As Integer, ByVal RangeEnd As Integer)
        ' The ID list is read once per CGlobal instance and reused by all of a page's chart calls; a
        ' database error here makes GetNodeList return Nothing.
        If ReadingNodeIDs Is Nothing Then
            Dim ids As New List(Of Integer)
            Using conn As New SqlConnection(System.Configuration.ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString)
                conn.Open()
                Using cmd As New SqlCommand("SELECT DISTINCT NodeID FROM dbo.WTRReadings WHERE NodeID IS NOT NULL", conn)
                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        While reader.Read()
                            ids.Add(CInt(reader(0)))
                        End While
                    End Using
                End Using
            End Using
            ' Sorting makes the members of a range arrive in ascending ID order.
            ids.Sort()
            ReadingNodeIDs = ids
        End If
        For Each id As Integer In ReadingNodeIDs
            If id >= RangeStart AndAlso id <= RangeEnd AndAlso Not SelectedNodeIDList.Contains(id) Then SelectedNodeIDList.Add(id)
        Next
    End Sub

    Public Function GetNodeIDListFromDB() As List(Of Integer)
        Dim NodeIDs As New List(Of Integer)
        For Each Node As NodeInfo In GetNodeInfoListFromDB()
            NodeIDs.Add(Node.NodeID)
        Next
        Return NodeIDs
    End Function

    Public Function GetNodeInfoListFromDB() As NodeInfo()
        Dim Nodes As New List(Of NodeInfo)
        Using conn As New SqlConnection(ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString)
            conn.Open()
            Using cmd As New SqlCommand("SELECT NodeID, [Precision], NodeDetail, NodeConfigDetail, MinValue, MaxValue FROM dbo.Nodesettings", conn)
                Using reader As SqlDataReader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim Node As New NodeInfo
                        Node.NodeID = reader("NodeID")
                        Node.Precision = reader("Precision")
                        Node.NodeDetail = reader("NodeDetail").ToString()
                        Node.NodeConfigDetail = reader("NodeConfigDetail").ToString()
                        Node.MinValue = reader("MinValue")
                        Node.MaxValue = reader("MaxValue")
                        Nodes.Add(Node)
                    End While
                End Using
            End Using
        End Using
        Return Nodes.ToArray()
    End Function

    ''' <summary>
    ''' The node's Units, or "" for a node that isn't there.
    ''' </summary>
    Public Function GetNodeIDUnits(ByVal NodeID As Integer) As String
        Using conn As New SqlConnection(ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString)
            conn.Open()
            Using cmd As New SqlCommand("SELECT Units FROM dbo.Nodesettings WHERE NodeID=@NodeID", conn)
                cmd.Parameters.AddWithValue("@NodeID", NodeID)
                Return Convert.ToString(cmd.ExecuteScalar())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The node's span, MaxValue - MinValue rounded to Integer; 0 for a node that isn't there.
    ''' </summary>
    Public Function GetNodeIDDelta(ByVal NodeID As Integer) As Integer
        For Each Node As NodeInfo In GetNodeInfoListFromDB()
            If Node.NodeID = NodeID Then
                Return Convert.ToInt32(Node.MaxValue - Node.MinValue)
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Thins chart data for plotting, in the order it was read: the first and the last point stay,
    ''' and in between a point stays only where its value has moved from the last kept one by more
    ''' than 1% of Delta (the node's span). With Delta 0, every change of value stays.
    ''' </summary>
    Public Function GetCompressedData(ByVal Data As Dictionary(Of DateTime, Double), ByVal Delta As Integer) As Dictionary(Of DateTime, Double)
        Dim Compressed As New Dictionary(Of DateTime, Double)
        Dim Index As Integer = 0
        Dim LastKept As Double = 0
        For Each Point As KeyValuePair(Of DateTime, Double) In Data
            If Index = 0 OrElse Index = Data.Count - 1 OrElse Math.Abs(Point.Value - LastKept) > Delta * 0.01 Then
                Compressed.Add(Point.Key, Point.Value)
                LastKept = Point.Value
            End If
            Index += 1
        Next
        Return Compressed
    End Function
End Class
