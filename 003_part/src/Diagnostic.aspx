<%@ Page AutoEventWireup="false" Inherits="Diagnostic" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Diagnostic</title></head>
<body>
<form id="form1" runat="server">
<h2>Newest raw reading of each node</h2>
<asp:Button ID="Button1" runat="server" Text="Refresh" />
<asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" EnableViewState="false" />
<asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:WGRDataConnectionString %>"
    SelectCommand="SELECT r.NodeID, n.Description, r.TimeStamp, r.Data FROM dbo.Readings r LEFT JOIN dbo.Nodesettings n ON n.NodeID = r.NodeID
        WHERE r.TimeStamp = (SELECT MAX(TimeStamp) FROM dbo.Readings WHERE NodeID = r.NodeID) ORDER BY r.NodeID" />
</form>
</body>
</html>
