Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.HttpRequest
Imports System.Web.HttpResponse

''' <summary>
''' Shared helpers that answer a browser callback by replacing the page's whole response with plain
''' text. The private constructor prevents instances.
''' </summary>
Public NotInheritable Class CallBackHelper

    Private Sub New()
    End Sub

    Public Shared ReadOnly Property IsCallBack() As Boolean
        Get
            Dim request As HttpRequest = GetHttpRequest()
            ' True whenever an IsCallBack entry exists in any part of Params, whatever its value.
            Return Not (request.Params.Item("IsCallBack") Is Nothing)
        End Get
    End Property

    Public Shared Sub Write(ByVal Text As String)
        Dim response As HttpResponse = GetHttpResponse()
        ' Drops anything already buffered, so the reply holds only Text. Response.End then stops
        ' further page processing.
        response.Clear()
        response.StatusCode = 200
        response.StatusDescription = "OK"
        response.Write(Text)
        response.[End]()
    End Sub

    ''' <summary>
    ''' Logs the full exception and sends only its message. The status code stays 200, so a caller
    ''' tells errors apart by the "ERROR" description.
    ''' </summary>
    Public Shared Sub HandleError(ByVal e As Exception)
        iControls.Log("Err in CallBackHelper.vb: " & e.ToString())

        Dim response As HttpResponse = GetHttpResponse()

        response.Clear()
        response.StatusCode = 200
        response.StatusDescription = "ERROR"
        response.Write(e.Message)
        response.[End]()
    End Sub

    Private Shared Function GetHttpResponse() As HttpResponse
        Dim response As HttpResponse = Nothing

        Try
            ' Outside a request, Current is Nothing. The resulting NullReferenceException is
            ' rethrown with a clearer message.
            response = Current.Response
        Catch ex As NullReferenceException
            Throw New Exception("CallBackHelper could not access current HttpResponse object", ex)
        End Try
        Return response
    End Function

    Private Shared Function GetHttpRequest() As HttpRequest
        Dim request As HttpRequest = Nothing

        Try
            request = Current.Request
        Catch ex As NullReferenceException
            Throw New Exception("CallBackHelper could not access current HttpRequest object", ex)
        End Try
        Return request
    End Function
End Class
