<%@ Page AutoEventWireup="false" Inherits="Graph_Freezer" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Freezer graphs</title></head>
<body>
<form id="form1" runat="server">
<h2>Freezer graphs</h2>
<asp:Label ID="Label1" runat="server" Text="Device" /> <asp:DropDownList ID="StartNodeID_DropDownList" runat="server" />
<asp:Button ID="AddNode_Button" runat="server" Text="Add node" />
<asp:CheckBox ID="AllNodes_CheckBox" runat="server" Text="All nodes" AutoPostBack="true" />
<br />
<asp:Label ID="Label2" runat="server" Text="Nodes" /> <asp:TextBox ID="SelectedNodeID_TextBox" runat="server" Width="300px" />
<asp:Button ID="Add_Button" runat="server" Text="Add" />
<asp:Button ID="Update_Button" runat="server" Text="Update" />
<asp:Button ID="Remove_Button" runat="server" Text="Remove" />
<asp:Button ID="ResetZoom_Button" runat="server" Text="Reset zoom" />
<br />
<asp:Label ID="Label3" runat="server" Text="From" /> <asp:TextBox ID="StartDT_TextBox" runat="server" />
<asp:Label ID="Label4" runat="server" Text="To" /> <asp:TextBox ID="EndDT_TextBox" runat="server" />
<br />
<asp:CheckBox ID="AutoScale_CheckBox" runat="server" Text="Auto scale" Checked="true" AutoPostBack="true" />
<asp:Label ID="Label5" runat="server" Text="Min" /> <asp:TextBox ID="Min_TextBox" runat="server" Text="-40" Enabled="false" />
<asp:Label ID="Label6" runat="server" Text="Max" /> <asp:TextBox ID="Max_TextBox" runat="server" Text="40" Enabled="false" />
<asp:CheckBox ID="Tooltip_CheckBox" runat="server" Text="Tooltip" AutoPostBack="true" />
<asp:CheckBox ID="YAXISZOOM_CheckBox" runat="server" Text="Y-axis zoom" AutoPostBack="true" />
<br />
<asp:Label ID="ErrorDisplay_Label" runat="server" ForeColor="Red" />
<asp:Panel ID="Panel1" runat="server">
<dcwc:Chart ID="Chart1" runat="server" Width="800px" Height="300px" EnableViewState="true">
    <ChartAreas><dcwc:ChartArea Name="Default" /></ChartAreas>
    <Titles><dcwc:Title Name="Title1" Text="Low stage current (Reading1)" /><dcwc:Title Name="Title2" Text="Selected Data Point=None" /></Titles>
</dcwc:Chart>
<dcwc:Chart ID="Chart2" runat="server" Width="800px" Height="300px" EnableViewState="true">
    <ChartAreas><dcwc:ChartArea Name="Default" /></ChartAreas>
    <Titles><dcwc:Title Name="Title1" Text="High stage current (Reading2)" /><dcwc:Title Name="Title2" Text="Selected Data Point=None" /></Titles>
</dcwc:Chart>
<dcwc:Chart ID="Chart3" runat="server" Width="800px" Height="300px" EnableViewState="true">
    <ChartAreas><dcwc:ChartArea Name="Default" /></ChartAreas>
    <Titles><dcwc:Title Name="Title1" Text="Freezer temperature (Reading5)" /><dcwc:Title Name="Title2" Text="Selected Data Point=None" /></Titles>
</dcwc:Chart>
<dcwc:Chart ID="Chart4" runat="server" Width="800px" Height="300px" EnableViewState="true">
    <ChartAreas><dcwc:ChartArea Name="Default" /></ChartAreas>
    <Titles><dcwc:Title Name="Title1" Text="Door switch (Reading4)" /><dcwc:Title Name="Title2" Text="Selected Data Point=None" /></Titles>
</dcwc:Chart>
</asp:Panel>
</form>
</body>
</html>
