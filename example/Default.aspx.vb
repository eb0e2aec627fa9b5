Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports iControls

''' <summary>The host's part for the example page: fills the controls and shows what arrived.</summary>
Public Class DefaultPage
    Inherits Page

    Protected result As Literal
    Protected fruit As AdvAutoCompleteTextBox
    Protected keyToAssign As TextBox
    Protected assignKey, showLists, acceptTerms As Button
    Protected ddl As iDropDownList
    Protected lb As iListBox
    Protected cbl As iCheckBoxList
    Protected rbl As iRadioButtonList
    Protected colour As iCompositeDropDownList
    Protected disableImage As CheckBox
    Protected confirmButton As ConfirmationButton
    Protected confirmLink As ConfirmationLinkButton
    Protected confirmImage As ConfirmationImageButton
    Protected singleClick As SingleClickButton
    Protected singleClickConfirm As SingleClickConfirmationButton
    Protected tabs As iMLTabs

    ''' <summary>
    ''' Handlers are attached in OnInit, before ASP.NET raises postback and change events, so they
    ''' are in place on every request, first load or postback; each one reports through Show.
    ''' </summary>
    Protected Overrides Sub OnInit(e As EventArgs)
        MyBase.OnInit(e)
        AddHandler fruit.Change, Sub() Show("Change: key " & fruit.KeyField & ", text " & fruit.Text)
        AddHandler assignKey.Click, Sub() fruit.KeyField = keyToAssign.Text
        ' SelectedValues(",") joins every selected value with commas; for the composite list,
        ' SelectedValue is the typed Other text or the list value, as the page tests expect.
        AddHandler showLists.Click, Sub() Show("Lists: " & ddl.SelectedValue & " | " & lb.SelectedValues(",") & " | " & cbl.SelectedValues(",") & " | " & rbl.SelectedValues(",") & " | colour " & colour.SelectedValue)
        ' IsValid holds the outcome of the validation that the Accept button's postback runs
        ' before Click.
        AddHandler acceptTerms.Click, Sub() Show("Terms valid: " & IsValid)
        AddHandler confirmButton.Click, Sub() Show("ConfirmationButton clicked")
        AddHandler confirmLink.Click, Sub() Show("ConfirmationLinkButton clicked")
        AddHandler confirmImage.Click, Sub() Show("ConfirmationImageButton clicked")
        AddHandler singleClick.Click, Sub() Show("SingleClickButton clicked")
        AddHandler singleClickConfirm.Click, Sub() Show("SingleClickConfirmationButton clicked")
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        MyBase.OnLoad(e)
        ' This is set on every request, before rendering, so the skin resource can build its
        ' stylesheet link from it ("skin/site.css").
        Session("SkinPath") = "skin/"
        ' This runs ahead of the postback check, so ticking the box disables the image button on
        ' any postback, not only on first load.
        confirmImage.Enabled = Not disableImage.Checked
        If IsPostBack Then Return
        Const fruitSql As String = "SELECT FruitID, FruitName, Favourite FROM Fruit ORDER BY FruitName"
        ' Populate(True, text, value) adds one extra first row ahead of the bound rows, here with
        ' an empty value.
        ddl.SQLString = fruitSql : ddl.Populate(True, "(choose a fruit)", "")
        lb.SQLString = fruitSql : lb.Populate()
        cbl.SQLString = fruitSql : cbl.Populate()
        rbl.SQLString = fruitSql : rbl.Populate()
        colour.SQLString = "SELECT DISTINCT Colour FROM Fruit ORDER BY Colour"
        colour.Populate(True, "(choose a colour)", "")
        Dim tabTable As New DataTable
        tabTable.Columns.Add("Caption") : tabTable.Columns.Add("TabKey") : tabTable.Columns.Add("URL") : tabTable.Columns.Add("Off", GetType(Boolean))
        For n As Integer = 1 To 7
            ' The fourth value is a comparison, so only Tab 3 has Off set to True; TabKey runs
            ' from "1" to "7".
            tabTable.Rows.Add("Tab " & n, CStr(n), "tab.htm?n=" & n, n = 3)
        Next
        tabs.DataBind(tabTable)
    End Sub

    Private Sub Show(text As String)
        ' Encoding keeps posted text from rendering as markup; PageClient.Result decodes it back.
        result.Text = Server.HtmlEncode(text)
    End Sub
End Class
