''' <summary>
''' Declares the page's control fields: two grids, two SQL data sources and three object data
''' sources. The class has no code of its own, so any binding comes from those controls' own
''' settings.
''' </summary>
Public Class New_readings
    Inherits System.Web.UI.Page

    Protected WithEvents GridView2 As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents SqlDataSource2 As Global.System.Web.UI.WebControls.SqlDataSource
    Protected WithEvents GridView1 As Global.System.Web.UI.WebControls.GridView
    Protected WithEvents Ereadings2 As Global.System.Web.UI.WebControls.ObjectDataSource
    Protected WithEvents Ereadings As Global.System.Web.UI.WebControls.ObjectDataSource
    Protected WithEvents engineering_readings As Global.System.Web.UI.WebControls.ObjectDataSource
    Protected WithEvents SqlDataSource1 As Global.System.Web.UI.WebControls.SqlDataSource

End Class
