<%@ Page AutoEventWireup="false" Inherits="BatteryStatusReport" %>
<!DOCTYPE html>
<html>
<head runat="server"><title>Battery status report</title></head>
<body>
<form id="form1" runat="server">
<rsweb:ReportViewer ID="ReportViewer1" runat="server" ProcessingMode="Remote" Width="100%">
    <ServerReport ReportServerUrl="<%$ AppSettings:ReportServerUrl %>" ReportPath="/Reports/BatteryStatusReport" />
</rsweb:ReportViewer>
</form>
</body>
</html>
