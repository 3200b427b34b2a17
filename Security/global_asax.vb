Namespace ASP

    ''' <summary>
    ''' The application class that SMSConfig's ApplicationInstance property is typed with.
    ''' </summary>
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class

End Namespace
