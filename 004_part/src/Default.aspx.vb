' Renders a status grid of sensor nodes, colouring each row and rewriting its status and reading
' labels from the bound row's fields and from node settings held in the database. Page_Load first
' caches the node settings list and builds a per-node count of distinct nonzero readings over the
' last two days, and GridView1_RowCreated then uses both for each data row. A row's status follows
' a fixed priority: error, then verify (a node with verify enabled whose reading did not change),
' then below or above the control limits, then a missing timestamp, and otherwise normal. Readings
' are formatted with each node's stored precision, and the fourth node's detail chooses the
' wording of the door switch label. Lookup and query failures are logged and fall back to defaults
' rather than stopping the page.
Imports System
Imports System.Data
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Drawing

Partial Class Default_Freezer
    Inherits System.Web.UI.Page

    Private globalObject As New CGlobal
    ''' <summary>
    ''' Scratch reference reused for every FindControl result; the Label created here is replaced
    ''' before it is ever read.
    ''' </summary>
    Private myLabel As New Label
    ''' <summary>
    ''' Set again for each row in GridView1_RowCreated from that node's config, so it only holds the
    ''' value for the row being built.
    ''' </summary>
    Dim EnableVerify As Boolean = False
    Public Structure NodeDetails
        Dim NodeID As Integer
        Dim DataCount As Integer
        Dim Reading As Decimal
    End Structure
    ''' <summary>
    ''' Maps node ID to 1 when the two-day query returned one distinct nonzero reading for that
    ''' node, and to 2 when it returned more; nodes with no rows are absent. Filled by
    ''' GetDuplicateData.
    ''' </summary>
    Dim ServerNodeDetails As New SortedDictionary(Of Integer, Integer)
    ''' <summary>
    ''' Node settings cached once per request by Page_Load and searched linearly by GetNodeIDDelta
    ''' and IsVerifyEnabled; it stays Nothing if loading fails, which those methods catch and log.
    ''' </summary>
    Dim NodeList() As CGlobal.NodeInfo
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim ConStr As String = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString
        Dim GetData As Boolean
        Dim rcount As Integer
        Dim MESSAGE As String = ""
        Dim i As Integer = 0
        'populate global nodelist here instead of onceach node
        globalObject.Log("Enter Page_Load()", "WGRWebApp", "Default.aspx.vb")
        Try
            ' Both caches have to be filled here, before rows are created, because the row handler
            ' only reads them. If this call throws, GetDuplicateData is skipped, ServerNodeDetails
            ' stays empty and no row can show Verify.
            NodeList = globalObject.GetNodeInfoListFromDB()
            GetDuplicateData()
        Catch ex As Exception
            globalObject.Log("Page_Load() Error;" + ex.Message, "WGRWebApp", "Default.aspx.vb")
        End Try


    End Sub


    Protected Sub GridView1_RowCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.GridViewRowEventArgs) Handles GridView1.RowCreated
        If e.Row.RowType = DataControlRowType.DataRow Then
            ' Rows whose Errors field evaluates to Nothing are left exactly as bound.
            If DataBinder.Eval(e.Row.DataItem, "Errors") Is Nothing Then
                Exit Sub
            End If
            Dim NodeID As Integer = DataBinder.Eval(e.Row.DataItem, "NodeID")
            EnableVerify = IsVerifyEnabled(DataBinder.Eval(e.Row.DataItem, "NodeID"))
            Dim Status1 As String = "OK"
            Dim Status2 As String = "OK"
            Dim Status3 As String = "OK"
            ' The branches are exclusive and ordered, so an errored row never shows Verify or a
            ' limit state even when those also hold. Labels are only overwritten while they still
            ' read OK, which keeps any other text already bound.
            If DataBinder.Eval(e.Row.DataItem, "Errors").ToString = "ERROR" Then '---------------------------------First test Error
                myLabel = e.Row.FindControl("lblError")
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Error"
                    End If
                End If
                e.Row.BackColor = Color.LightPink
                Status1 = "Error"
                Status2 = "Error"
                Status3 = "Error"
                myLabel = e.Row.FindControl("lblCS1") 'quality
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Error"
                    End If
                End If
                myLabel = e.Row.FindControl("lblCS2") 'quality
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Error"
                    End If
                End If
                myLabel = e.Row.FindControl("lblTC") 'quality
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Error"
                    End If
                End If
            ElseIf EnableVerify And IsDuplicate(DataBinder.Eval(e.Row.DataItem, "NodeID")) Then '---------------------Second test Verify
                myLabel = e.Row.FindControl("lblError")
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Verify"
                    End If
                End If
                e.Row.BackColor = Color.LightYellow
                Status1 = "Verify"
                Status2 = "Verify"
                Status3 = "Verify"
                myLabel = e.Row.FindControl("lblCS1") 'quality
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Verify"
                    End If
                End If
                myLabel = e.Row.FindControl("lblCS2") 'quality
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Verify"
                    End If
                End If
                myLabel = e.Row.FindControl("lblTC") 'quality
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Verify"
                    End If
                End If
            ElseIf DataBinder.Eval(e.Row.DataItem, "Below_LCL").ToString = "TRUE" Then '----------------------------Third test low
                myLabel = e.Row.FindControl("lblError")
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Lower Ctl Limit"
                    End If
                End If
                e.Row.BackColor = Color.PeachPuff
            ElseIf DataBinder.Eval(e.Row.DataItem, "Above_UCL").ToString = "TRUE" Then '-----------------------------4th test high
                myLabel = e.Row.FindControl("lblError")
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Upper Ctl Limit"
                    End If
                End If
                e.Row.BackColor = Color.PeachPuff
            ElseIf DataBinder.Eval(e.Row.DataItem, "TimeStamp").ToString = "" Then '-----------------------------5th test stale
                myLabel = e.Row.FindControl("lblError")
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Inactive"
                    End If
                End If
                e.Row.BackColor = Color.LightGray
                Status1 = "Inactive"
                Status2 = "Inactive"
                Status3 = "Inactive"
                myLabel = e.Row.FindControl("lblCS1") 'quality
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Inactive"
                    End If
                End If
                myLabel = e.Row.FindControl("lblCS2") 'quality
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Inactive"
                    End If
                End If
                myLabel = e.Row.FindControl("lblTC") 'quality
                If myLabel IsNot Nothing Then
                    If myLabel.Text = "OK" Then
                        myLabel.Text = "Inactive"
                    End If
                End If
            Else
                e.Row.BackColor = Color.White '-----------------------------Last test is within above limit or below at thi point
            End If


            ' Without a first reading, the door switch and reading labels keep their bound text.
            If (DataBinder.Eval(e.Row.DataItem, "Reading1") Is DBNull.Value) Then
                Exit Sub
            End If

            Dim Precision1 As Integer = 0
            Dim Precision2 As Integer = 0
            Dim Precision3 As Integer = 0
            Dim Precision4 As Integer = 0
            Dim NodeDetail1 As String = ""
            Dim NodeDetail2 As String = ""
            Dim NodeDetail3 As String = ""
            Dim NodeDetail4 As String = ""
            ' Each row covers four consecutive node IDs starting at its NodeID; every lookup fills
            ' that node's precision and detail, which stay 0 and an empty string when the ID is
            ' not in NodeList.
            Dim NodeDelta1 As Integer = GetNodeIDDelta(NodeID, Precision1, NodeDetail1)
            Dim NodeDelta2 As Integer = GetNodeIDDelta(NodeID + 1, Precision2, NodeDetail2)
            Dim NodeDelta3 As Integer = GetNodeIDDelta(NodeID + 2, Precision3, NodeDetail3)
            Dim NodeDelta4 As Integer = GetNodeIDDelta(NodeID + 3, Precision4, NodeDetail4)

            'add these lines so msgs on row 0 for CS1 will refer to door switch vs. door propped
            'note: option digi or binary will determine here
            If NodeDetail4 = "BINARY-T/F" Then
                'lblDoorSwitch
                myLabel = e.Row.FindControl("lblDoorSwitch")
                ' The fourth node's detail picks the word pair, and a Reading4 above zero gives
                ' the first word; e.g. 1 under BINARY-O/C shows OPEN and 0 shows CLOSE. Any other
                ' detail leaves the label as bound.
                If myLabel IsNot Nothing Then
                    If DataBinder.Eval(e.Row.DataItem, "Reading4") > 0 Then
                        myLabel.Text = "TRUE"
                    Else
                        myLabel.Text = "FALSE"
                    End If
                End If

            ElseIf NodeDetail4 = "BINARY-O/O" Then
                'lblDoorSwitch
                myLabel = e.Row.FindControl("lblDoorSwitch")
                If myLabel IsNot Nothing Then
                    If DataBinder.Eval(e.Row.DataItem, "Reading4") > 0 Then
                        myLabel.Text = "ON"
                    Else
                        myLabel.Text = "OFF"
                    End If
                End If
            ElseIf NodeDetail4 = "BINARY-A/I" Then
                'lblDoorSwitch
                myLabel = e.Row.FindControl("lblDoorSwitch")
                If myLabel IsNot Nothing Then
                    If DataBinder.Eval(e.Row.DataItem, "Reading4") > 0 Then
                        myLabel.Text = "ACTIVE"
                    Else
                        myLabel.Text = "INACTIVE"
                    End If
                End If
            ElseIf NodeDetail4 = "BINARY-O/C" Then
                'lblDoorSwitch
                myLabel = e.Row.FindControl("lblDoorSwitch")
                If myLabel IsNot Nothing Then
                    If DataBinder.Eval(e.Row.DataItem, "Reading4") > 0 Then
                        myLabel.Text = "OPEN"
                    Else
                        myLabel.Text = "CLOSE"
                    End If
                End If
            End If


            ' A stored precision of -1 leaves the label as bound; otherwise the reading is rounded
            ' to that many decimals and suffixed with the row status, e.g. 3.14159 at precision 2
            ' with status OK gives 3.14    -OK.
            If Not Precision1 = -1 Then
                myLabel = e.Row.FindControl("lblReading1")
                If myLabel IsNot Nothing Then
                    myLabel.Text = FormatNumber(DataBinder.Eval(e.Row.DataItem, "Reading1"), Precision1) & "    -" & Status1
                End If
            End If
            If Not Precision2 = -1 Then
                myLabel = e.Row.FindControl("lblReading2")
                If myLabel IsNot Nothing Then
                    myLabel.Text = FormatNumber(DataBinder.Eval(e.Row.DataItem, "Reading2"), Precision2) & "    -" & Status2
                End If
            End If
            If Not Precision3 = -1 Then
                myLabel = e.Row.FindControl("lblReading3")
                If myLabel IsNot Nothing Then
                    ' The third label shows the Reading5 column, formatted with the third node's
                    ' precision.
                    myLabel.Text = FormatNumber(DataBinder.Eval(e.Row.DataItem, "Reading5"), Precision3) & "    -" & Status3
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Finds the first NodeList entry with this ID, copies its precision and detail into the ByRef
    ''' arguments and returns MaxValue minus MinValue converted to an Integer. With no match, or
    ''' when NodeList is Nothing, the arguments keep the caller's values and 0 is returned.
    ''' </summary>
    Private Function GetNodeIDDelta(ByVal NodeID As Integer, ByRef Precision As Integer, ByRef NodeDetail As String) As Integer
        Try
            Dim i As Integer = 0

            For i = 0 To NodeList.Length - 1
                If NodeID = NodeList(i).NodeID Then
                    Precision = NodeList(i).Precision
                    NodeDetail = NodeList(i).NodeDetail
                    Return Convert.ToInt32(NodeList(i).MaxValue - NodeList(i).MinValue)
                End If
            Next
        Catch ex As Exception
            globalObject.Log("GetNodeIDDelta() Error;" + ex.Message, "WGRWebApp", "Default.aspx.vb")
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' Returns True when any NodeList entry with this ID has EnableVerify=True in its config
    ''' detail. Both sides of And are evaluated, so a Nothing config detail throws in Contains; the
    ''' Catch logs it and False is returned.
    ''' </summary>
    Private Function IsVerifyEnabled(ByVal NodeID As Integer) As Boolean
        Try
            Dim i As Integer = 0
            For i = 0 To NodeList.Length - 1
                If NodeID = NodeList(i).NodeID Then
                    If NodeList(i).NodeConfigDetail <> "" And NodeList(i).NodeConfigDetail.Contains("EnableVerify=True") Then
                        Return True
                    End If
                End If
            Next
        Catch ex As Exception
            globalObject.Log("IsVerifyEnabled() Error;" + ex.Message, "WGRWebApp", "Default.aspx.vb")
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Every pass of the loop makes the same check, so the result depends only on the stored count:
    ''' an absent node gives False, 1 gives True, and 2 gives False once the loop ends. An empty
    ''' dictionary skips the loop and gives False.
    ''' </summary>
    Private Function IsDuplicate(ByVal NodeID As Integer) As Boolean
        Dim i As Integer = 0
        For i = 0 To ServerNodeDetails.Count - 1
            If Not ServerNodeDetails.ContainsKey(NodeID) Then
                Return False
            End If
            If ServerNodeDetails(NodeID) < 2 Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Fills ServerNodeDetails from one UNION ALL query over every node ID the database lists,
    ''' covering the two days up to now.
    ''' </summary>
    Private Function GetDuplicateData() As Boolean
        Dim startdate As DateTime = Now.AddDays(-2)
        Dim enddate As DateTime = Now
        Dim con As SqlConnection = Nothing
        Try
            ' This local list of plain IDs shadows the NodeList field inside this method.
            Dim NodeList As List(Of Integer) = globalObject.GetNodeIDListFromDB()
            Dim conStr As String = ConfigurationManager.ConnectionStrings("WGRDataConnectionString").ConnectionString
            Dim strSQL As New System.Text.StringBuilder
            Dim i As Integer = 0
            con = New SqlConnection(conStr)
            ' Each branch groups a node's nonzero readings by value and keeps at most two groups,
            ' so a node yields one row when its reading never changed and two when it did; e.g.
            ' readings 5.0, 5.0, 5.1 give two rows.
            For i = 0 To NodeList.Count - 1
                ' Each node gets its own numbered @NodeID parameter, so the UNION ALL branches can
                ' be bound separately. An empty node list builds an empty command, which fails on
                ' execute, closes the connection and is logged below.
                strSQL.Append("select distinct TOP(2) count(*) datacount , nodeid, Reading  " & _
                            "from dbo.Readings_EngValue " & _
                            "where  timestamp between @StartDate and @EndDate " & _
                            "and nodeID=@NodeID" & i & " and Reading<>'0.0' " & _
                            "group by Nodeid,Reading ")
                If i < NodeList.Count - 1 Then
                    strSQL.Append(" union all ")
                End If
            Next


            con.Open()
            Dim com As SqlCommand
            com = New SqlCommand(strSQL.ToString(), con)
            com.Parameters.AddWithValue("@StartDate", startdate)
            com.Parameters.AddWithValue("@EndDate", enddate)
            For i = 0 To NodeList.Count - 1
                com.Parameters.AddWithValue("@NodeID" & i, NodeList(i))
            Next
            Dim reader As SqlDataReader
            reader = com.ExecuteReader()

            Dim count As Integer = 0
            ' Column 1 is nodeid. The first row for a node stores 1 and any further row raises it
            ' to 2, which IsDuplicate treats as changing data.
            While reader.Read()
                If ServerNodeDetails.ContainsKey(reader(1)) Then
                    ServerNodeDetails(reader(1)) = 2
                Else
                    ServerNodeDetails.Add(reader(1), 1)
                End If
            End While
            con.Close()
        Catch ex As Exception
            ' The connection is closed on both paths; ServerNodeDetails keeps whatever entries
            ' were added before the failure.
            If con IsNot Nothing Then
                con.Close()
            End If
            globalObject.Log("GetDuplicateData() Error;" + ex.Message, "WGRWebApp", "Default.aspx.vb")
        End Try
    End Function

    ''' <summary>
    ''' Only records that page loading has finished.
    ''' </summary>
    Protected Sub Page_LoadComplete(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LoadComplete
        globalObject.Log("Enter Page_LoadComplete()", "WGRWebApp", "Default.aspx.vb")
    End Sub
End Class
