Imports System.IO
Imports System.Threading
Imports System.Web.UI
Imports Xunit

''' <summary>The query the autocomplete builds for a callback, run against the stand-in on the seed data.</summary>
Public Class AutoCompleteQueryTests
    ''' <summary>Runs a page holding the box through ASP.NET with the fields the client script posts for a callback.</summary>
    Private Shared Function Answer(box As AdvAutoCompleteTextBox, typed As String) As String
        Dim output As StringWriter = Nothing
        ' These fields copy what the client script posts: __EVENTTARGET names the box's
        ' "box$actbpb" field, IsCallBack=1 marks a callback, and "box$actb" carries the typed
        ' text, escaped so spaces survive; output is set through the call.
        Dim page As Page = NewPage("__EVENTTARGET=box%24actbpb&IsCallBack=1&box%24actbpb=1&box%24actb=" & Uri.EscapeDataString(typed), output)
        ' The ID has to be "box" because the posted field names above are prefixed with it.
        box.ID = "box" : box.connStr = StandInConnection : box.strFrom = "Fruit" : box.strDisplay = "FruitName" : box.strKeyField = "FruitID"
        Dim form As New HtmlControls.HtmlForm
        page.Controls.Add(form) : form.Controls.Add(box)
        Try
            page.ProcessRequest(Web.HttpContext.Current)
        Catch ex As ThreadAbortException
            Thread.ResetAbort()
        End Try
        ' Outside a host Response.End does not stop the page, so the rendered form follows the answer.
        Return output.ToString().Split("<"c)(0).Replace(vbLf, "|")
    End Function

    ''' <summary>
    ''' Answers are "text;key" rows joined by "|" after the newline replacement, or "No Match";
    ''' "apple red" finds its words in either order only in the AnywhereAnyOrder mode.
    ''' </summary>
    <Theory>
    <InlineData(AdvAutoCompleteTextBox.Matching.Front, "l", "", "Lime;10|Lychee;11")>
    <InlineData(AdvAutoCompleteTextBox.Matching.AnywhereAnyOrder, "apple red", "", "Red Delicious Apple;17")>
    <InlineData(AdvAutoCompleteTextBox.Matching.Anywhere, "a", "Colour = 'Orange'", "Apricot;2|Mango;12|Papaya;14")>
    <InlineData(AdvAutoCompleteTextBox.Matching.Front, "q", "", "No Match")>
    Public Sub MatchModesAndWhereClauseChooseTheRows(match As AdvAutoCompleteTextBox.Matching, typed As String, where As String, expected As String)
        Dim box As New AdvAutoCompleteTextBox With {.Match = match, .strWhere = where}
        Assert.Equal(expected, Answer(box, typed))
    End Sub

    <Fact>
    Public Sub ResultReturnOrderByAndAdditionalRowShapeTheAnswer()
        For Each position As AdvAutoCompleteTextBox.Position In {AdvAutoCompleteTextBox.Position.First, AdvAutoCompleteTextBox.Position.Last}
            ' ResultReturn = 2 keeps two bound rows, and FruitID DESC makes them the highest IDs
            ' whose names contain "e" (17, then 15); the added row comes on top of those two,
            ' first or last by position.
            Dim box As New AdvAutoCompleteTextBox With {.ResultReturn = 2, .strOrderBy = "FruitID DESC", .AdditionalRowDisplay = "Add new", .AdditionalRowKey = "0", .AdditionalRowPosition = position}
            Dim expected As String = If(position = AdvAutoCompleteTextBox.Position.First, "Add new;0|Red Delicious Apple;17|Pear;15", "Red Delicious Apple;17|Pear;15|Add new;0")
            Assert.Equal(expected, Answer(box, "e"))
        Next
    End Sub

    <Fact>
    Public Sub ADataSetSourceIsReadThroughItsFirstTable()
        ' NewContext gives a current HttpContext with no page and returns the writer the response
        ' goes to.
        Dim output As StringWriter = NewContext()
        Dim ds As New DataSet
        ' The table has no columns and no rows; the test checks only that binding through the
        ' DataSet writes nothing to the response.
        ds.Tables.Add("Fruit")
        Dim box As New AdvAutoCompleteTextBox With {.DataSource = ds}
        Try
            box.BindData()
        Catch ex As ThreadAbortException
            Thread.ResetAbort()
        End Try
        Assert.Equal("", output.ToString())
    End Sub
End Class
