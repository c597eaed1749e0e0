''' <summary>
''' The site's start: loads the settings and the connection string that every page reads.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        modData.ConnStr = GlobalSearchMod.InitApp()
    End Sub
End Class
