Imports Xunit

''' <summary>One test a job, on the example page served by fastcgi-mono-server4 behind nginx.</summary>
Public Class PageTests
    ''' <summary>
    ''' This is the client-validation prefix ASP.NET writes into a submit control's onclick; the
    ''' expected scripts below are built around it.
    ''' </summary>
    Private Const ClientValidation As String = " if (typeof(Page_ClientValidate) == 'function') {if (Page_ClientValidate() == false) { return false; }} "

    ''' <summary>
    ''' A new client per test means a new cookie container and so a separate session for each test.
    ''' </summary>
    Private Shared Function OpenPage(Optional query As String = "") As PageClient
        Dim page As New PageClient
        page.Open(query)
        Return page
    End Function

    <Fact>
    Public Sub J1_AutocompleteCallbackAnswersMatchesOrNoMatch()
        Dim page As PageClient = OpenPage()
        ' The callback fields lack the last value; each use appends the typed text as the value of
        ' "fruit$actb".
        Dim callback = {"__EVENTTARGET", "fruit$actbpb", "fruit$actbpb", "1", "IsCallBack", "1", "fruit$actb"}
        ' "li" matches anywhere in the name ("Chili", "Delicious"), and the rows come back ordered
        ' by name, one "text;key" pair per line.
        Assert.Equal("Chili Pepper;6" & vbLf & "Lime;10" & vbLf & "Olive;13" & vbLf & "Red Delicious Apple;17", page.Post(callback.Concat({"li"}).ToArray()))
        ' The page is opened again because Post takes its hidden fields from the last Html, which
        ' is now the callback answer and not the page.
        page.Open()
        Assert.Equal("No Match", page.Post(callback.Concat({"zzz"}).ToArray()))
    End Sub

    <Fact>
    Public Sub J2_AssignedKeyShowsItsNameAndAnUnknownKeyClears()
        Dim page As PageClient = OpenPage()
        ' Setting KeyField on the server makes the box render the name for key 10 and keep the key
        ' in its hidden field.
        page.Post("keyToAssign", "10", "assignKey", "Assign key")
        Assert.Equal("Lime", page.ValueOf("fruit_actb"))
        Assert.Equal("10", page.ValueOf("fruit_hfld"))
        Assert.Contains("fruit_Js.SetTextBoxCss();", page.Html)
        ' With key 999 no row matches, so text and hidden key both render empty instead of keeping
        ' the posted "Lime".
        page.Post("keyToAssign", "999", "assignKey", "Assign key", "fruit$actb", "Lime", "fruit$hfld", "10")
        Assert.Equal("", page.ValueOf("fruit_actb"))
        Assert.Equal("", page.ValueOf("fruit_hfld"))
    End Sub

    <Fact>
    Public Sub J3_PickWithAutoPostBackRaisesChange()
        Dim page As PageClient = OpenPage()
        ' Posting the hidden postback button's field, as auto postback does after a pick, raises
        ' Change with the posted key and text.
        page.Post("fruit$actb", "Lime", "fruit$hfld", "10", "fruit$postbackbtn", "")
        Assert.Equal("Change: key 10, text Lime", page.Result)
    End Sub

    <Fact>
    Public Sub J5_CheckboxValidatorFailsUntilTheBoxIsTicked()
        Dim page As PageClient = OpenPage()
        ' The page holds more than one check box validator, but the shared function must be
        ' written once.
        Assert.Single(Text.RegularExpressions.Regex.Matches(page.Html, "function cb_verify"))
        Assert.Contains("termsCheck.evaluationfunction = ""cb_verify"";", page.Html)
        ' The one function reaches each validator's check box through the span it is handed.
        Assert.Contains("var val = document.all[val.controltovalidate];", page.Html)
        ' The evaluation function is assigned in script, never as an HTML attribute on the
        ' validator's span.
        Assert.DoesNotContain("evaluationfunction=", page.Html)
        ' With no "terms" field posted the check box counts as unticked, so validation fails.
        page.Post("acceptTerms", "Accept")
        Assert.Equal("Terms valid: False", page.Result)
        page.Post("acceptTerms", "Accept", "terms", "on")
        Assert.Equal("Terms valid: True", page.Result)
    End Sub

    <Fact>
    Public Sub J6_ConfirmationButtonsAskThenPostBack()
        Dim page As PageClient = OpenPage()
        ' The button runs clientCheck() before validation and uses its own message with the
        ' apostrophe escaped; the link and the image use the default "Are you sure?".
        Assert.Equal("if (!clientCheck()) { return false; } " & ClientValidation & " if (!confirm('Don\'t you want to go on?')) { return false; } ;", page.OnClickOf("confirmButton"))
        Assert.StartsWith(ClientValidation & " if (!confirm('Are you sure?')) { return false; } ", page.OnClickOf("confirmLink"))
        Assert.StartsWith(ClientValidation & " if (!confirm('Are you sure?')) { return false; } ", page.OnClickOf("confirmImage"))
        page.Post("confirmButton", "Confirm")
        Assert.Equal("ConfirmationButton clicked", page.Result)
        ' A link button posts back through __doPostBack, so naming it in __EVENTTARGET is enough.
        page.Post("__EVENTTARGET", "confirmLink")
        Assert.Equal("ConfirmationLinkButton clicked", page.Result)
        ' An image button is recognised from the posted click coordinates, sent as name.x and
        ' name.y.
        page.Post("confirmImage.x", "3", "confirmImage.y", "4")
        Assert.Equal("ConfirmationImageButton clicked", page.Result)
        Assert.Contains("src=""images/ok.svg""", page.Html)
        ' The check box posts back and OnLoad disables the image button, which then renders its
        ' disabled image.
        page.Post("__EVENTTARGET", "disableImage", "disableImage", "on")
        Assert.Contains("src=""images/disabled.svg""", page.Html)
    End Sub

    <Fact>
    Public Sub J7_SingleClickButtonDisablesItselfAndPostsOnce()
        Dim page As PageClient = OpenPage()
        ' The script disables the button and changes its label, then calls __doPostBack itself,
        ' since a disabled button is not posted with the form; the test therefore posts through
        ' __EVENTTARGET.
        Assert.Equal("if (!clientCheck()) { return false; } " & ClientValidation & " this.value = 'Saving...';this.disabled = true;__doPostBack('singleClick','');", page.OnClickOf("singleClick"))
        page.Post("__EVENTTARGET", "singleClick")
        Assert.Equal("SingleClickButton clicked", page.Result)
    End Sub

    <Fact>
    Public Sub J8_SingleClickConfirmationButtonConfirmsBeforeDisabling()
        Dim page As PageClient = OpenPage()
        ' The confirm comes ahead of the disabling, so a cancelled click returns before the button
        ' is disabled.
        Assert.Equal("if (!clientCheck()) { return false; } " & ClientValidation & " if (!confirm('Post once?')) { return false; }  this.value = 'Please wait';this.disabled = true;__doPostBack('singleClickConfirm','');", page.OnClickOf("singleClickConfirm"))
        page.Post("__EVENTTARGET", "singleClickConfirm")
        Assert.Equal("SingleClickConfirmationButton clicked", page.Result)
    End Sub

    <Fact>
    Public Sub J9_ScrollOffsetsComeBackAfterAPostBack()
        Dim page As PageClient = OpenPage()
        ' The offsets posted in the hidden fields are rendered back, and the script puts them back
        ' on scrollBox and records them again on each scroll.
        page.Post("scrollMem$hidScrollTop", "120", "scrollMem$hidScrollLeft", "30", "showLists", "Show selections")
        Assert.Equal("120", page.ValueOf("scrollMem_hidScrollTop"))
        Assert.Equal("30", page.ValueOf("scrollMem_hidScrollLeft"))
        Assert.Contains("document.getElementById('scrollBox').scrollTop = document.getElementById('scrollMem_hidScrollTop').value;", page.Html)
        Assert.Contains("document.getElementById('scrollBox').onscroll = scrollMem_SMSSP;", page.Html)
    End Sub

    <Fact>
    Public Sub J10_SkinResourceLinksTheStylesheetUnderTheSessionSkinPath()
        ' The link joins the session skin path "skin/" that OnLoad sets with the stylesheet's file
        ' name.
        Assert.Contains("<link href=""skin/site.css"" type=""text/css"" rel=""stylesheet"" />", OpenPage().Html)
    End Sub

    <Fact>
    Public Sub J15_CompositeListReturnsTheOtherTextOrTheListValue()
        Dim page As PageClient = OpenPage()
        ' On first load the Other text box is hidden; the script shows it when the selected index
        ' equals the list's otindx attribute.
        Assert.Contains("id=""colour_txtOther"" style=""Visibility:hidden;""", page.Html)
        Assert.Contains("if (document.getElementById(ddlID).selectedIndex == document.getElementById(ddlID).getAttribute('otindx'))", page.Html)
        ' With "Other" chosen the typed text is the value; with "Red" chosen the list value wins,
        ' even though "Teal" is still posted.
        page.Post("colour$ddlList", "Other", "colour$txtOther", "Teal", "showLists", "Show selections")
        Assert.EndsWith("colour Teal", page.Result)
        Assert.DoesNotContain("Visibility:hidden", page.Html)
        page.Post("colour$ddlList", "Red", "colour$txtOther", "Teal", "showLists", "Show selections")
        Assert.EndsWith("colour Red", page.Result)
        Assert.Contains("id=""colour_txtOther"" style=""Visibility:hidden;""", page.Html)
    End Sub

    <Fact>
    Public Sub J16_QueryStringKeySelectsItsTab()
        ' Key 4 is the fourth bound row, drawn as tabs_Lnk3, because link numbers start at 0 while
        ' the keys start at 1.
        Dim page As PageClient = OpenPage("?%C2%ABPnTabKey%C2%BB=4")
        Assert.Matches("id=""tabs_Lnk3"" class=""SelectedMTablink""", page.Html)
        ' The script opens the selected tab's link in the frame named tabFrame, unless the page
        ' already shows that address.
        Assert.Contains("var lnk = document.getElementById('tabs_Lnk3');" & vbCrLf & "if (lnk && lnk.href != location.href) window.open(lnk.href,'tabFrame');", page.Html)
        ' A posted selection whose link is no longer drawn leaves the bound selection in place.
        page.Post("tabs$hfld", "tabs_Lnk9", "showLists", "Show selections")
        ' The seven rows are drawn as tabs_Lnk0 to tabs_Lnk6, so the posted tabs_Lnk9 matches no
        ' link and Lnk3 stays selected.
        Assert.Matches("id=""tabs_Lnk3"" class=""SelectedMTablink""", page.Html)
    End Sub
End Class
