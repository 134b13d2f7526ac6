Imports System.IO
Imports System.Web
Imports System.Web.SessionState
Imports Xunit

' The pages share the process's settings and HttpContext.Current: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Gives a page of the library what the ASP.NET host gives it: an application domain set up for
''' System.Web, a request with its Response, and a session.
''' </summary>
Module PageHost
    Sub New()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c) & "/"
        AppDomain.CurrentDomain.SetData(".appPath", folder)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".hostingVirtualPath", "/")
        AppDomain.CurrentDomain.SetData(".hostingInstallDir", Path.GetDirectoryName(GetType(Object).Assembly.Location))
        AppDomain.CurrentDomain.SetData(".appId", "CommonFiles.Tests")
        ' As under a real host, the settings are read from web.config in the application folder.
        AppDomain.CurrentDomain.SetData(".:!MonoAspNetHostedApp!:.", "yes")
    End Sub

    ''' <summary>Makes the page and runs it through a request, with the session naming database.</summary>
    Function Open(Of T As {UI.Page, New})(Optional ByVal database As String = "") As T
        Dim page As New T()
        Dim context As New HttpContext(New HttpRequest("Default.aspx", "http://localhost/Default.aspx", ""), New HttpResponse(New StringWriter()))
        SessionStateUtility.AddHttpSessionStateToContext(context, New HttpSessionStateContainer("test", New SessionStateItemCollection(), New HttpStaticObjectsCollection(), 20, True, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
        HttpContext.Current = context
        page.ProcessRequest(context)
        context.Session("DORROVIA.OACS.DBNAME") = database
        Return page
    End Function
End Module
