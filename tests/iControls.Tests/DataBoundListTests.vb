Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Xunit

Public Class DataBoundListTests
    ''' <summary>
    ''' Ordering by FruitID puts IDs 1 to 17 in order, so after an added row at index 0 each row's
    ''' index equals its ID.
    ''' </summary>
    Private Const FruitSql As String = "SELECT FruitID, FruitName, Favourite FROM Fruit ORDER BY FruitID"

    <Fact>
    Public Sub iDropDownList_PopulateBindsRowsAfterTheAddedRow()
        Dim ddl As New iDropDownList With {.ConnectionString = StandInConnection, .DataTextField = "FruitName", .DataValueField = "FruitID",
            .SQLString = "SELECT TOP 3 FruitID, FruitName FROM Fruit WHERE FruitName LIKE N'%li%' ORDER BY FruitName"}
        ' ErrorMsg is the assertion message, so a failed Populate shows the database error.
        Assert.True(ddl.Populate(True, "(choose)", ""), ddl.ErrorMsg)
        Assert.Equal({"(choose)", "Chili Pepper", "Lime", "Olive"}, ddl.Items.Cast(Of ListItem).Select(Function(i) i.Text))
        ' The added row's value is the empty string passed to Populate; the others are FruitIDs.
        Assert.Equal({"", "6", "10", "13"}, ddl.Items.Cast(Of ListItem).Select(Function(i) i.Value))
    End Sub

    <Fact>
    Public Sub iDropDownList_BadQueryReturnsFalseWithErrorMsg()
        Dim ddl As New iDropDownList With {.ConnectionString = StandInConnection, .SQLString = "SELECT FruitID FROM NoSuchTable"}
        ' Populate reports a failed query by returning False rather than throwing, leaving the
        ' error text in ErrorMsg.
        Assert.False(ddl.Populate())
        Assert.Contains("NoSuchTable", ddl.ErrorMsg)
    End Sub

    <Fact>
    Public Sub AConnectionStringSetInCodeCannotBeReadFromViewState()
        Dim output As IO.StringWriter = Nothing
        ' The connection string is set in Load, after view state tracking has begun, so a control
        ' keeping it in ViewState would write it into the rendered field.
        Dim page As Page = NewPage(, output)
        Dim list As New iCheckBoxList With {.ID = "cbl"}
        page.Controls.Add(New HtmlControls.HtmlForm) : page.Controls(0).Controls.Add(list)
        AddHandler page.Load, Sub() list.ConnectionString = StandInConnection
        page.ProcessRequest(Web.HttpContext.Current)
        Dim viewState As String = Regex.Match(output.ToString(), "id=""__VIEWSTATE"" value=""([^""]+)""").Groups(1).Value
        Assert.NotEmpty(viewState)
        ' Decoded from base64, the view state must not contain the connection string's Password
        ' keyword.
        Assert.DoesNotContain("Password", Text.Encoding.UTF8.GetString(Convert.FromBase64String(viewState)))
    End Sub

    <Fact>
    Public Sub PopulateGivesItsConnectionBackWhenBindingFails()
        ' With a pool of one, a connection left open by a failed Populate makes the next one time out.
        Dim pooled As String = StandInConnection & ";Max Pool Size=1;Connect Timeout=3;Application Name=PopulateFails"
        ' A text field missing from the result makes binding fail after the query has already
        ' taken a connection from the pool.
        Dim ddl As New iDropDownList With {.ConnectionString = pooled, .SQLString = FruitSql, .DataTextField = "NoSuchField"}
        Dim colour As New iCompositeDropDownList With {.ConnectionString = pooled, .SQLString = FruitSql, .DataTextField = "NoSuchField"}
        ' The Application Name gives this test its own connection string, so this pool of one is
        ' not shared with other tests.
        Assert.False(ddl.Populate())
        Assert.False(colour.Populate())
        ddl.DataTextField = "FruitName" : colour.DataTextField = "FruitName"
        ' Had either failure kept its connection, this call would wait the 3-second timeout for
        ' the pool and fail.
        Assert.True(ddl.Populate(), ddl.ErrorMsg)
        Assert.True(colour.Populate(), colour.ErrorMsg)
    End Sub

    <Theory>
    <InlineData(GetType(iListBox))>
    <InlineData(GetType(iCheckBoxList))>
    <InlineData(GetType(iRadioButtonList))>
    Public Sub PopulatePreselectsFlaggedRowsAndReportsTheSelection(listType As Type)
        ' Held as Object, the list is reached by late binding, so the same calls run on all three
        ' list types.
        Dim list As Object = Activator.CreateInstance(listType)
        list.ConnectionString = StandInConnection : list.SQLString = FruitSql
        list.DataTextField = "FruitName" : list.DataValueField = "FruitID" : list.DataSelectField = "Favourite"
        Assert.True(list.Populate(True, "(none)", "0"), list.ErrorMsg)
        ' The 17 fruit rows plus the added "(none)" row.
        Assert.Equal(18, list.Items.Count)
        Assert.Equal("(none)", list.Items(0).Text)
        Assert.Equal(3, list.SelectedCount())
        ' Favourite is set for IDs 1, 4 and 10; with "(none)" at index 0 and IDs in order, their
        ' indexes are 1, 4 and 10 too.
        Assert.Equal("1,4,10", list.SelectedValues(","))
        ' Without a separator the same members return arrays instead of one joined string.
        Assert.Equal({"1", "4", "10"}, list.SelectedValues())
        Assert.Equal("1; 4; 10", list.SelectedIndexes("; "))
        Assert.Equal({1, 4, 10}, list.SelectedIndexes())
        Assert.Equal({"Apple", "Blackberry", "Lime"}, CType(list.SelectedItems(), ListItemCollection).Cast(Of ListItem).Select(Function(i) i.Text))
        list.SelectAll()
        ' SelectAll counts the added "(none)" row as well, so all 18.
        Assert.Equal(18, list.SelectedCount())
        list.DeselectAll()
        Assert.Equal("", list.SelectedValues(","))
        Assert.Empty(list.SelectedValues())
        Assert.Empty(list.SelectedIndexes())
    End Sub
End Class
