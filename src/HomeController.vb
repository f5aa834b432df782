Imports System.Web.Mvc

Public Class HomeController
    Inherits System.Web.Mvc.Controller

    ''' <summary>
    ''' Fills ViewData with the title and welcome message that the matching Index view renders.
    ''' </summary>
    Function Index() As ActionResult

        ViewData("Message") = "Welcome to the Passwordstate API Documentation page."
        ViewData("Title") = "Index"

        Return View()
    End Function

End Class
