<%@ Page AutoEventWireup="false" Inherits="Example.DefaultPage" %>
<!DOCTYPE html>
<html>
<head runat="server">
  <title>iControls example</title>
  <ic:SkinResource ID="skin" runat="server" hrefs="site.css" />
  <script>function clientCheck() { return !document.getElementById('blockClient').checked; }</script>
</head>
<body>
<form id="form1" runat="server">
  <p id="result"><asp:Literal ID="result" runat="server" /></p>

  <fieldset><legend>Autocomplete (J1-J3)</legend>
    <ic:AdvAutoCompleteTextBox ID="fruit" runat="server" strFrom="Fruit" strDirectAssignFrom="Fruit" strDisplay="FruitName"
      strKeyField="FruitID" ListItemCssClass="acItem" ListItemHoverCssClass="acHover" ItemSelectedCssClass="acPicked"
      NoSelectionCssClass="acNone" AutoPostBack="true" />
    Key: <asp:TextBox ID="keyToAssign" runat="server" Columns="4" />
    <asp:Button ID="assignKey" runat="server" Text="Assign key" CausesValidation="false" />
  </fieldset>

  <fieldset><legend>Lists (J11-J15)</legend>
    <ic:iDropDownList ID="ddl" runat="server" DataTextField="FruitName" DataValueField="FruitID" />
    <ic:iListBox ID="lb" runat="server" SelectionMode="Multiple" Rows="5" DataTextField="FruitName" DataValueField="FruitID" DataSelectField="Favourite" />
    <ic:iCheckBoxList ID="cbl" runat="server" RepeatColumns="6" DataTextField="FruitName" DataValueField="FruitID" DataSelectField="Favourite" />
    <ic:iRadioButtonList ID="rbl" runat="server" RepeatColumns="6" DataTextField="FruitName" DataValueField="FruitID" />
    Colour: <ic:iCompositeDropDownList ID="colour" runat="server" DataTextField="Colour" DataValueField="Colour" />
    <asp:Button ID="showLists" runat="server" Text="Show selections" CausesValidation="false" />
  </fieldset>

  <fieldset><legend>Buttons (J6-J8)</legend>
    <label><input type="checkbox" id="blockClient" /> client function says no</label>
    <asp:CheckBox ID="disableImage" runat="server" Text="disable image button" AutoPostBack="true" />
    <asp:TextBox ID="required" runat="server" Text="filled" />
    <asp:RequiredFieldValidator ID="requiredCheck" runat="server" ControlToValidate="required" ErrorMessage="required" />
    <br />
    <ic:ConfirmationButton ID="confirmButton" runat="server" Text="Confirm" ClientSideFuncCall="clientCheck()" ConfirmationMessage="Don't you want to go on?" />
    <ic:ConfirmationLinkButton ID="confirmLink" runat="server" Text="Confirm link" />
    <ic:ConfirmationImageButton ID="confirmImage" runat="server" ImageUrl="images/ok.svg" DisabledImageURL="images/disabled.svg" />
    <ic:SingleClickButton ID="singleClick" runat="server" Text="Single click" WaitMessage="Saving..." ClientSideFuncCall="clientCheck" />
    <ic:SingleClickConfirmationButton ID="singleClickConfirm" runat="server" Text="Single click, confirmed" ConfirmationMessage="Post once?" ClientSideFuncCall="clientCheck" />
  </fieldset>

  <fieldset><legend>Check box validator (J5)</legend>
    <asp:CheckBox ID="terms" runat="server" Text="I agree" />
    <ic:CheckboxValidator ID="termsCheck" runat="server" ControlToValidate="terms" ValidationGroup="terms" ErrorMessage="Please tick the box" />
    <asp:Button ID="acceptTerms" runat="server" Text="Accept" ValidationGroup="terms" />
  </fieldset>

  <fieldset><legend>Scroll memory (J9)</legend>
    <div id="scrollBox"><div style="height:600px;width:900px">Scroll me, then post back.</div></div>
    <ic:ScrollMem ID="scrollMem" runat="server" TrackElementID="scrollBox" />
  </fieldset>

  <fieldset><legend>Tabs (J16)</legend>
    <ic:iMLTabs ID="tabs" runat="server" CaptionField="Caption" KeyField="TabKey" URLField="URL" DisabledField="Off" MaxTabsPerRow="4" Target="tabFrame" />
    <iframe name="tabFrame" width="400" height="40"></iframe>
  </fieldset>
</form>
</body>
</html>
