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
        Assert.Contains("System.InvalidOperationException: lookup failed", output.ToString())
        ' With no LogPath setting the module logs under its default folder name, relative to the working folder.
        Assert.Contains("Err in CallBackHelper.vb: lookup failed", File.ReadAllText("C:\Log\iCtrls_" & Format(Today, "d MMM yyyy") & ".txt"))
    End Sub
End Class
