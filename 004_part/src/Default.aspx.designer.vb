Partial Public Class Default_Freezer

    Protected WithEvents GridView1 As Global.System.Web.UI.WebControls.GridView

    Protected WithEvents wgrdata As Global.System.Web.UI.WebControls.SqlDataSource
End Class
