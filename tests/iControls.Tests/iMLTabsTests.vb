Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Checks how iMLTabs binds a DataTable and renders it. Each test builds a control on a fresh page
''' with NewTabs, binds a table from TabTable, renders it with RenderHtml and matches the HTML with
''' regular expressions. NewTabs sets the field names and CSS classes that the assertions search
''' for, so SelectedCaption only works with the SelectedMTablink class it assigns.
''' </summary>
Public Class iMLTabsTests
    ''' <summary>
    ''' Keys run from 1 to count, and Off is true for each key listed in disabledKeys; TabTable(4,
    ''' 1, 2) disables Tab 1 and Tab 2.
    ''' </summary>
    Private Shared Function TabTable(count As Integer, ParamArray disabledKeys() As Integer) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("Caption") : dt.Columns.Add("Key") : dt.Columns.Add("URL") : dt.Columns.Add("Off", GetType(Boolean))
        For i As Integer = 1 To count
            dt.Rows.Add("Tab " & i, CStr(i), "tab.htm?n=" & i, Array.IndexOf(disabledKeys, i) >= 0)
        Next
        Return dt
    End Function

    Private Shared Function NewTabs() As iMLTabs
        Dim tabs As New iMLTabs With {.ID = "tabs", .CaptionField = "Caption", .KeyField = "Key", .URLField = "URL", .MaxTabsPerRow = 6,
            .PnTabCss = "pnMTabs", .PnTabLinkCss = "MTablink", .SelectedPnTabLinkCss = "SelectedMTablink", .Target = "content"}
        NewPage().Controls.Add(tabs)
        Return tabs
    End Function

    Private Shared Function SelectedCaption(html As String) As String
        ' Returns the text after the selected link's opening tag, or an empty string when no tab
        ' is marked selected.
        Return Regex.Match(html, "class=""SelectedMTablink""[^>]*>([^<]*)<").Groups(1).Value
    End Function

    <Fact>
    Public Sub DataBind_BalancesRowsAndSelectsFirstTab()
        Dim tabs As iMLTabs = NewTabs()
        tabs.DataBind(TabTable(14))
        Dim html As String = RenderHtml(tabs)
        ' Counts the cells in each rendered table; 14 tabs with MaxTabsPerRow 6 are expected to
        ' split 5, 5, 4 rather than 6, 6, 2.
        Dim perRow = Regex.Matches(html, "<table[\s\S]*?</table>").Cast(Of Match).Select(Function(m) Regex.Matches(m.Value, "<td").Count).ToArray()
        Assert.Equal(New Integer() {5, 5, 4}, perRow)
        Assert.Equal("Tab 1", SelectedCaption(html))
        ' The expected href shows the row's key added as an extra query parameter to the URL
        ' column's value.
        Assert.Contains("href=""/tab.htm?n=1&amp;%c2%abPnTabKey%c2%bb=1""", html)
        Assert.Contains("target=""content""", html)
    End Sub

    <Fact>
    Public Sub DataBind_SelectKeyWinsAndDisabledTabsDoNotNavigate()
        Dim tabs As iMLTabs = NewTabs()
        tabs.DisabledField = "Off" : tabs.JScriptField = "Script"
        Dim table As DataTable = TabTable(8, 1)
        ' An expression column gives every row the same script.
        table.Columns.Add("Script", GetType(String), "'track(this)'")
        tabs.DataBind(table, "5")
        Dim html As String = RenderHtml(tabs)
        Assert.Equal("Tab 5", SelectedCaption(html))
        ' Disabled Tab 1 still runs its script but then returns false instead of switching tabs.
        Assert.Matches("onClick=""track\(this\);;return false;""[^>]*>Tab 1<", html)
        Assert.Matches("onClick=""track\(this\);if \(this.className == &#39;MTablink&#39;\) {}return tabs_Js.SetSelectedTab\(this\);""[^>]*>Tab 2<", html)
    End Sub

    <Fact>
    Public Sub DataBind_FirstEnabledRowIsSelectedWhenNoKeyIsGiven()
        Dim tabs As iMLTabs = NewTabs()
        tabs.DisabledField = "Off"
        tabs.DataBind(TabTable(4, 1, 2))
        Assert.Equal("Tab 3", SelectedCaption(RenderHtml(tabs)))
    End Sub

    <Fact>
    Public Sub DataBind_DisabledAndSelectedTabRendersNothing()
        Dim tabs As iMLTabs = NewTabs()
        tabs.DisabledField = "Off"
        ' Key 2 is both selected and disabled, so the test expects empty output.
        tabs.DataBind(TabTable(4, 2), "2")
        Assert.Equal("", RenderHtml(tabs))
    End Sub

    <Fact>
    Public Sub DataBind_MissingOrUnknownFieldsThrow()
        Dim tabs As iMLTabs = NewTabs()
        tabs.URLField = ""
        Assert.Throws(Of Exception)(Sub() tabs.DataBind(TabTable(2)))
        tabs.URLField = "Link"
        tabs.JScriptField = "Script"
        ' One exception is expected to name every unknown column.
        Dim ex = Assert.Throws(Of Exception)(Sub() tabs.DataBind(TabTable(2)))
        Assert.Contains("""Link""", ex.Message)
        Assert.Contains("""Script""", ex.Message)
    End Sub
End Class
