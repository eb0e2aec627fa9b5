Imports System.IO
Imports System.Web
Imports System.Web.UI

''' <summary>
''' Gives a control the HttpContext and Page that ASP.NET would, and renders it to a string.
''' </summary>
Friend Module TestHost
    ''' <summary>The SQL Server stand-in that tests/run.sh starts with example/seed.sql.</summary>
    Friend Const StandInConnection As String = "Data Source=127.0.0.1,14333;Initial Catalog=master;User ID=sa;Password=stand-in"

    ''' <summary>Sets HttpContext.Current to a request for Default.aspx; the response is written to the returned writer.</summary>
    Friend Function NewContext(Optional query As String = "") As StringWriter
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        Dim output As New StringWriter
        HttpContext.Current = New HttpContext(New HttpRequest("Default.aspx", "http://localhost/Default.aspx", query), New HttpResponse(output))
        Return output
    End Function

    Friend Function NewPage(Optional query As String = "", Optional ByRef output As StringWriter = Nothing) As Page
        output = NewContext(query)
        Return New Page With {.AppRelativeVirtualPath = "~/Default.aspx", .EnableEventValidation = False}
    End Function

    Friend Function RenderHtml(ctl As Control) As String
        Dim sw As New StringWriter
        ctl.RenderControl(New HtmlTextWriter(sw))
        Return sw.ToString
    End Function
End Module
