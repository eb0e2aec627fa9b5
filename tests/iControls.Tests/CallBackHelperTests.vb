Imports System.IO
Imports System.Threading
Imports System.Web
Imports Xunit

Public Class CallBackHelperTests
    <Fact>
    Public Sub J4_HandleErrorAnswersTheErrorWithStatusERRORAndLogsIt()
        Dim output As StringWriter = NewContext("IsCallBack=1")
        Assert.True(CallBackHelper.IsCallBack)
        Try
            CallBackHelper.HandleError(New InvalidOperationException("lookup failed"))
        Catch ex As ThreadAbortException
            Thread.ResetAbort()
        End Try
        Assert.Equal("ERROR", HttpContext.Current.Response.StatusDescription)
        ' The caller gets the message alone; the exception's type and stack go to the log.
        Assert.Equal("lookup failed", output.ToString())
        ' With no LogPath setting the module logs under its default folder name, relative to the working folder.
        Assert.Contains("Err in CallBackHelper.vb: System.InvalidOperationException: lookup failed", File.ReadAllText("C:\Log\iCtrls_" & Format(Today, "d MMM yyyy") & ".txt"))
    End Sub
End Class
