<%@ Page AutoEventWireup="false" Inherits="Default_UPS" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>UPS status</title></head>
<body>
<form id="form1" runat="server">
<h2>UPS battery status</h2>
<asp:Label ID="Label1" runat="server" Text="Battery" /> <asp:DropDownList ID="Battery_DropDownList" runat="server" />
<asp:Label ID="Label2" runat="server" Text="Bank" /> <asp:DropDownList ID="Bank_DropDownList" runat="server" />
<asp:Label ID="Label3" runat="server" Text="String" /> <asp:DropDownList ID="String_DropDownList" runat="server" />
<asp:Button ID="Graph_Button" runat="server" Text="Graph" PostBackUrl="~/003_part/src/Graph_UPS_Latest.aspx" />
<asp:GridView ID="GridView1" runat="server" DataSourceID="SqlDataSource1" />
<asp:SqlDataSource ID="SqlDataSource1" runat="server" ConnectionString="<%$ ConnectionStrings:TALVITRADataConnectionString %>"
    SelectCommand="SELECT n.NodeID, n.Description, r.TimeStamp, r.Reading1 AS Voltage, r.Reading2 AS Temperature, r.Reading3 AS Resistance
        FROM dbo.Nodesettings n LEFT JOIN dbo.WTRReadings r ON r.NodeID = n.NodeID
        AND r.TimeStamp = (SELECT MAX(TimeStamp) FROM dbo.WTRReadings WHERE NodeID = n.NodeID)
        WHERE n.Description LIKE '%BAT%' ORDER BY n.NodeID" />
</form>
</body>
</html>
