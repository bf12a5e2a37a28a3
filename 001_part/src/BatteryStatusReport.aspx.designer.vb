Option Strict On
Option Explicit On

Partial Public Class BatteryStatusReport

    '''<summary>
    '''ReportViewer1 control.
    '''</summary>
    '''<remarks>
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents ReportViewer1 As Global.Microsoft.Reporting.WebForms.ReportViewer

End Class
