<%@ Page AutoEventWireup="false" Inherits="AlarmReset" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Alarm reset</title></head>
<body>
<form id="form1" runat="server">
<h2>Alarm reset</h2>
<asp:Label ID="Label1" runat="server" EnableViewState="false" Text="Clears the lower and upper control limit trips of every node." />
<asp:Button ID="Button1" runat="server" Text="Reset alarms" />
<asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" />
<asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>"
    SelectCommand="SELECT NodeID, Description, LCL_Tripped, UCL_Tripped FROM dbo.NodeSettings ORDER BY NodeID" />
</form>
</body>
</html>
