<%@ Page AutoEventWireup="false" Inherits="Graph_UPS_Latest" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>UPS latest graph</title></head>
<body>
<form id="form1" runat="server">
<h2>UPS batteries: latest readings</h2>
<asp:Label ID="Label1" runat="server" Text="Battery" /> <asp:DropDownList ID="Battery_DropDownList" runat="server" EnableViewState="false" />
<asp:Label ID="Label2" runat="server" Text="Bank" /> <asp:DropDownList ID="Bank_DropDownList" runat="server" EnableViewState="false" />
<asp:Label ID="Label3" runat="server" Text="String" /> <asp:DropDownList ID="String_DropDownList" runat="server" EnableViewState="false" />
<br />
<asp:Label ID="Label4" runat="server" Text="Nodes (e.g. 3,10-12)" /> <asp:TextBox ID="SelectedNodeID_TextBox" runat="server" />
<asp:Button ID="Show_Button" runat="server" Text="Show" />
<br />
<dcwc:Chart ID="Chart1" runat="server" Width="700px" Height="300px">
    <ChartAreas><dcwc:ChartArea Name="Default" /></ChartAreas>
    <Titles><dcwc:Title Name="Title1" Text="Voltage (Reading1)" /></Titles>
</dcwc:Chart>
<dcwc:Chart ID="Chart2" runat="server" Width="700px" Height="300px">
    <ChartAreas><dcwc:ChartArea Name="Default" /></ChartAreas>
    <Titles><dcwc:Title Name="Title1" Text="Temperature (Reading2)" /></Titles>
</dcwc:Chart>
<dcwc:Chart ID="Chart3" runat="server" Width="700px" Height="300px">
    <ChartAreas><dcwc:ChartArea Name="Default" /></ChartAreas>
    <Titles><dcwc:Title Name="Title1" Text="Resistance (Reading3)" /></Titles>
</dcwc:Chart>
</form>
</body>
</html>
