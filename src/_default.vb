Namespace PasswordstateMobile
    ''' <summary>
    ''' Base page of the site's pages.
    ''' </summary>
    Public Class _default
        Inherits System.Web.UI.Page
    End Class
End Namespace
