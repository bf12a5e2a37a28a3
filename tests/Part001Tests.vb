Imports Xunit

Public Class Part001Tests

    <Fact>
    Public Sub BatteryStatusReport_OpensWithItsViewer()
        Dim Report As Page = Page.Open("001_part/src/BatteryStatusReport.aspx")
        ' The page is expected to name the report path and report server its viewer points at, not
        ' to render the report itself.
        Assert.Contains("Report /Reports/BatteryStatusReport of the report server http://localhost/ReportServer", Report.Html)
    End Sub
End Class
