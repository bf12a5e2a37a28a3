' A plain stand-in for the ReportViewer web control (Microsoft.Reporting.WebForms), which no
' registry serves. The real control shows a report that a report server renders; that server can't
' be had here, so this one renders a panel naming the report and the server it stands for, and
' fetches nothing. It holds only what the page's markup sets.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Microsoft.Reporting.WebForms

    Public Enum ProcessingMode
        Local
        Remote
    End Enum

    Public Class ServerReport
        ' Text, not a Uri: under Mono the markup's <%$ AppSettings %> value arrives unconverted.
        Public Property ReportServerUrl As String
        Public Property ReportPath As String = ""
    End Class

    <ParseChildren(True)>
    Public Class ReportViewer
        Inherits WebControl

        Public Property ProcessingMode As ProcessingMode
        <PersistenceMode(PersistenceMode.InnerProperty)>
        Public ReadOnly Property ServerReport As New ServerReport

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            writer.WriteEncodedText("Report " & ServerReport.ReportPath & " of the report server " & _
                ServerReport.ReportServerUrl & " (" & ProcessingMode.ToString() & " processing)")
        End Sub
    End Class
End Namespace
