<%@ Page AutoEventWireup="false" Inherits="New_readings" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>New readings</title></head>
<body>
<form id="form1" runat="server">
<h2>Newest raw readings</h2>
<asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" />
<asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:WGRDataConnectionString %>"
    SelectCommand="SELECT TOP(20) NodeID, TimeStamp, Reading1, Reading2, Reading3, Reading4, Reading5 FROM dbo.WTRReadings ORDER BY TimeStamp DESC, NodeID" />
<h2>Newest engineering readings</h2>
<asp:GridView ID="GridView2" runat="server" DataSourceID="SqlDataSource2" />
<asp:SqlDataSource ID="SqlDataSource2" runat="server" ConnectionString="<%$ ConnectionStrings:WGRDataConnectionString %>"
    SelectCommand="SELECT TOP(20) NodeID, TimeStamp, Reading1, Reading2, Reading3, Reading4, Reading5 FROM dbo.WTRReadings_EngValue ORDER BY TimeStamp DESC, NodeID" />
</form>
</body>
</html>
