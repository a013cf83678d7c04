''' <summary>
''' At startup, stores the SqlConnection1 connection string from configuration in application state
''' under that same key.
''' </summary>
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        Application.Add("SqlConnection1", System.Configuration.ConfigurationManager.ConnectionStrings("SqlConnection1").ConnectionString)
    End Sub

End Class
