Imports System.IO
Imports System.Web
Imports System.Web.UI

''' <summary>
''' Gives a control the HttpContext and Page that ASP.NET would, and renders it to a string.
''' </summary>
Friend Module TestHost
    ''' <summary>The SQL Server stand-in that tests/run.sh starts with example/seed.sql.</summary>
    Friend Const StandInConnection As String = "Data Source=127.0.0.1,14333;Initial Catalog=master;User ID=sa;Password=stand-in"

    Friend Function NewPage(Optional query As String = "") As Page
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        HttpContext.Current = New HttpContext(New HttpRequest("Default.aspx", "http://localhost/Default.aspx", query), New HttpResponse(New StringWriter))
        Return New Page With {.AppRelativeVirtualPath = "~/Default.aspx", .EnableEventValidation = False}
    End Function

    Friend Function RenderHtml(ctl As Control) As String
        Dim sw As New StringWriter
        ctl.RenderControl(New HtmlTextWriter(sw))
        Return sw.ToString
    End Function
End Module
