Imports Microsoft.Reporting.WebForms
Imports Microsoft.Reporting

Partial Public Class BatteryStatusReport
    Inherits System.Web.UI.Page

End Class
