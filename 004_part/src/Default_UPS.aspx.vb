' Fills three drop-down lists for choosing a battery node the first time the page loads. One query
' reads every node's ID and description. Rows whose joined "ID-description" text contains "BAT" go
' into the battery list, and their descriptions are kept in NodeDescList. Each kept description is
' then split on underscores, with the first part feeding the bank list and the second part feeding
' the string list, each without repeats. Errors are swallowed, so a failure leaves the lists
' partly or wholly empty.
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Web.UI.WebControls

Public Class Default_UPS

    Inherits System.Web.UI.Page

    Protected WithEvents GridView1 As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label2 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents Label3 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents String_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Bank_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Battery_DropDownList As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents Graph_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents GraphHistory_Button As Global.System.Web.UI.WebControls.Button
    Protected WithEvents SqlDataSource1 As Global.System.Web.UI.WebControls.SqlDataSource

    ''' <summary>
    ''' Holds only the descriptions of matching BAT rows, in reader order. It is rebuilt per request
    ''' and filled only on first load.
    ''' </summary>
    Private NodeDescList As New List(Of String)

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Refilling on a postback would add the battery entries a second time, because that list
        ' has no duplicate check.
        If Not IsPostBack Then
            FillNodeList()
        End If
    End Sub


    Private Sub FillNodeList()

        Dim myConnectionSTR As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim mySqlQuery As String = ""

        Dim Buffer As String
        Buffer = ""
        mySqlQuery = "SELECT [NodeID],[description] FROM [TALVITRAData].[dbo].[Nodesettings]"
        Try
            Using myConnectioN As New SqlConnection(myConnectionSTR)
                myConnectioN.Open()
                Dim myCommand As New SqlCommand(mySqlQuery, myConnectioN)
                Dim myResults As SqlDataReader = myCommand.ExecuteReader()
                ' With no rows, Exit Sub leaves all three lists empty, and the Using block still
                ' closes the connection.
                If myResults.HasRows = False Then
                    Exit Sub
                End If

                While myResults.Read() 'Read until end of the results.
                    ' Example: NodeID 7 with description "BAT1_S2" gives "7-BAT1_S2". The BAT test
                    ' runs on this joined text, so a match in the ID also counts.
                    Buffer = myResults(0) & "-" & myResults(1)
                    If (Buffer.Contains("BAT")) Then
                        Battery_DropDownList.Items.Add(Buffer)
                        NodeDescList.Add(myResults(1))


                    End If

                End While
                myConnectioN.Close()
            End Using
            Dim tempStrArray() As String
            For i As Integer = 0 To NodeDescList.Count - 1
                Dim row As String = NodeDescList(i)
                ' "BAT1_S2" splits into "BAT1" for the bank and "S2" for the string. A description
                ' with no underscore gives one element, so index 1 throws and the empty Catch ends
                ' filling at that row.
                tempStrArray = row.Split("_"c)
                Dim newStrg As New ListItem(tempStrArray(0))
                ' Contains compares item text and value, so a bank shared by many batteries is
                ' listed once.
                If (Not Bank_DropDownList.Items.Contains(newStrg)) Then
                    Bank_DropDownList.Items.Add(tempStrArray(0))
                End If
                Dim newStrg1 As New ListItem(tempStrArray(1))
                If (Not String_DropDownList.Items.Contains(newStrg1)) Then
                    String_DropDownList.Items.Add(tempStrArray(1))
                End If
            Next

        Catch ex As Exception
        End Try

    End Sub




End Class
