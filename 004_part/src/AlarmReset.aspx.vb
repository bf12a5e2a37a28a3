' Clears the lower and upper limit trip flags in the node settings table with one button press,
' then rebinds the grid so the page shows the flags as stored after the attempt. Page_Load only
' writes a log entry; all the work happens in the click handler.
Imports System.data.sqlClient
Imports System.configuration

Public Class AlarmReset
    Inherits System.Web.UI.Page

    Protected WithEvents Button1 As Global.System.Web.UI.WebControls.Button
    Protected WithEvents Label1 As Global.System.Web.UI.WebControls.Label
    Protected WithEvents SqlDataSource1 As Global.System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents GridView1 As Global.System.Web.UI.WebControls.GridView

    Private globalObject As New CGlobal

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        globalObject.Log("Enter Page_Load()", "TALVITRAWebApp", "AlarmReset.aspx.vb")
    End Sub

    Protected Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        ' The connection string is read from configuration on every click, under the same name the
        ' other pages use.
        Dim myConnectionSTR As String = ConfigurationManager.ConnectionStrings("TALVITRADataConnectionString").ConnectionString
        Dim mySqlQuery As String = ""

        ' With no WHERE clause, this statement resets both flags on every node row at once, not on
        ' a selected node.
        mySqlQuery = "UPDATE [TALVITRAData].[dbo].[NodeSettings] SET [LCL_Tripped] = 0,[UCL_Tripped] = 0"
        Try
            Using myConnectioN As New SqlConnection(myConnectionSTR)
                myConnectioN.Open()
                ' Perform first query
                Dim myCommand As New SqlCommand(mySqlQuery, myConnectioN)
                Dim myResult As Object

                myResult = myCommand.ExecuteScalar()

                myCommand = Nothing

                myConnectioN.Close()
            End Using
        Catch ex As Exception
            ' On failure the error goes to the event log and Label1 says so; the grid below is still
            ' rebound with the flags unchanged.
            Dim MyGlobal As New CGlobal
            MyGlobal.WriteToEventLog(ex.Message, EventLogEntryType.Error)
            Label1.Text = MyGlobal.Error_Message
        End Try


        ' DataBind makes GridView1 requery through SqlDataSource1, so the grid reflects this
        ' click's update instead of the rows it showed before.
        GridView1.DataBind()

    End Sub
End Class
