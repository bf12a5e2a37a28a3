<%@ Page AutoEventWireup="false" Inherits="Default_Freezer" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Freezer status</title></head>
<body>
<form id="form1" runat="server">
<h2>Freezer status</h2>
<asp:GridView ID="GridView1" runat="server" DataSourceID="wgrdata" AutoGenerateColumns="False">
    <Columns>
        <asp:BoundField DataField="NodeID" HeaderText="Device" />
        <asp:BoundField DataField="Description" HeaderText="Description" />
        <asp:TemplateField HeaderText="Status"><ItemTemplate><asp:Label ID="lblError" runat="server" Text="OK" /></ItemTemplate></asp:TemplateField>
        <asp:TemplateField HeaderText="Low stage current"><ItemTemplate><asp:Label ID="lblReading1" runat="server" /> <asp:Label ID="lblCS1" runat="server" Text="OK" /></ItemTemplate></asp:TemplateField>
        <asp:TemplateField HeaderText="High stage current"><ItemTemplate><asp:Label ID="lblReading2" runat="server" /> <asp:Label ID="lblCS2" runat="server" Text="OK" /></ItemTemplate></asp:TemplateField>
        <asp:TemplateField HeaderText="Freezer temperature"><ItemTemplate><asp:Label ID="lblReading3" runat="server" /> <asp:Label ID="lblTC" runat="server" Text="OK" /></ItemTemplate></asp:TemplateField>
        <asp:TemplateField HeaderText="Door switch"><ItemTemplate><asp:Label ID="lblDoorSwitch" runat="server" /></ItemTemplate></asp:TemplateField>
        <asp:BoundField DataField="TimeStamp" HeaderText="Last reading" />
    </Columns>
</asp:GridView>
<asp:SqlDataSource ID="wgrdata" runat="server" ConnectionString="<%$ ConnectionStrings:WGRDataConnectionString %>"
    SelectCommand="SELECT n.NodeID, n.Description, CASE WHEN n.Error = 1 THEN 'ERROR' ELSE '' END AS Errors,
        CASE WHEN n.LCL_Tripped = 1 THEN 'TRUE' ELSE 'FALSE' END AS Below_LCL, CASE WHEN n.UCL_Tripped = 1 THEN 'TRUE' ELSE 'FALSE' END AS Above_UCL,
        r.TimeStamp, r.Reading1, r.Reading2, r.Reading4, r.Reading5
        FROM dbo.Nodesettings n LEFT JOIN dbo.WTRReadings_EngValue r ON r.NodeID = n.NodeID
        AND r.TimeStamp = (SELECT MAX(TimeStamp) FROM dbo.WTRReadings_EngValue WHERE NodeID = n.NodeID)
        WHERE n.NodeID = n.DeviceID ORDER BY n.NodeID" />
</form>
</body>
</html>
