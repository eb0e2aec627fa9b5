Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web

''' <summary>
''' Drives the example page (example/start.sh, started by tests/run.sh) over HTTP as a browser would: it keeps
''' the session cookie and posts the page's own hidden fields back with the fields a user would send.
''' </summary>
Friend Class PageClient
    Friend Const Address As String = "http://127.0.0.1:8031/Default.aspx"
    Private ReadOnly _cookies As New CookieContainer
    Friend Property Html As String
    Friend Property StatusDescription As String

    Friend Function Open(Optional query As String = "") As String
        Return Send(WebRequest.CreateHttp(Address & query), Nothing)
    End Function

    ''' <summary>Posts name/value pairs, after the page's __VIEWSTATE, __EVENTVALIDATION and other hidden fields.</summary>
    Friend Function Post(ParamArray pairs() As String) As String
        Dim fields As New Dictionary(Of String, String)
        For Each m As Match In Regex.Matches(Html, "<input type=""hidden"" name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            fields(m.Groups(1).Value) = HttpUtility.HtmlDecode(m.Groups(2).Value)
        Next
        For i As Integer = 0 To pairs.Length - 1 Step 2
            fields(pairs(i)) = pairs(i + 1)
        Next
        Dim request As HttpWebRequest = WebRequest.CreateHttp(Address)
        request.Method = "POST"
        request.ContentType = "application/x-www-form-urlencoded"
        Return Send(request, String.Join("&", fields.Select(Function(f) HttpUtility.UrlEncode(f.Key) & "=" & HttpUtility.UrlEncode(f.Value))))
    End Function

    Private Function Send(request As HttpWebRequest, body As String) As String
        request.CookieContainer = _cookies
        request.Timeout = 120000
        If body IsNot Nothing Then
            Using w As New StreamWriter(request.GetRequestStream())
                w.Write(body)
            End Using
        End If
        Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse), r As New StreamReader(response.GetResponseStream())
            StatusDescription = response.StatusDescription
            Html = r.ReadToEnd()
        End Using
        Return Html
    End Function

    ''' <summary>The text the page's Click and Change handlers show.</summary>
    Friend ReadOnly Property Result As String
        Get
            Return HttpUtility.HtmlDecode(Regex.Match(Html, "<p id=""result"">(.*?)</p>").Groups(1).Value)
        End Get
    End Property

    ''' <summary>The rendered value of the input with this id ("" when it has none).</summary>
    Friend Function ValueOf(id As String) As String
        Dim tag As String = Regex.Match(Html, "<input[^>]*id=""" & id & """[^>]*>").Value
        Return HttpUtility.HtmlDecode(Regex.Match(tag, "value=""([^""]*)""").Groups(1).Value)
    End Function

    ''' <summary>The decoded onclick script of the element with this id.</summary>
    Friend Function OnClickOf(id As String) As String
        Dim tag As String = Regex.Match(Html, "<(input|a)[^>]*id=""" & id & """[^>]*>").Value
        Return HttpUtility.HtmlDecode(Regex.Match(tag, "onclick=""([^""]*)""", RegexOptions.IgnoreCase).Groups(1).Value)
    End Function
End Class
