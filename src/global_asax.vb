Namespace ASP

    ''' <summary>
    ''' The application class that the page's ApplicationInstance names.
    ''' </summary>
    Public Class global_asax
        Inherits HttpApplication
    End Class

End Namespace
