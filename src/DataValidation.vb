''' <summary>
''' The base page of the library's classes: DBAccess and the pages above it are Web Forms pages.
''' </summary>
Public Class DataValidation
    Inherits System.Web.UI.Page
End Class
