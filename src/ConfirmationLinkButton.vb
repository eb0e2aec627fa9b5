' A LinkButton that asks before it posts back. The rendered link's onclick runs an optional page
' function, then the page validators, then a confirm dialog, and returns false from the first
' check that fails, which cancels the link's postback. Properties are backed by the Attributes
' collection, so their values, including defaults stored on first read, appear as attributes of
' the rendered anchor.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.ComponentModel
Imports System.ComponentModel.Design
<DefaultProperty("Text"), _
ToolboxData("<{0}:ConfirmationLinkButton runat=server></{0}:ConfirmationLinkButton>")> _
Public Class ConfirmationLinkButton
    Inherits LinkButton

    Private _confMsg As String = "Are you sure?"
    Private _ShowConfMsg As Boolean = True

    <Bindable(True), Category("Confirmation")> _
    Public Property ConfirmationMessage() As String
        Get
            ' The setter trims, so a message of only spaces is stored as empty and reads back as
            ' the default "Are you sure?".
            If Len(Attributes("ConfirmationMessage")) < 1 Then Attributes("ConfirmationMessage") = _confMsg
            Return Attributes("ConfirmationMessage")
        End Get
        Set(ByVal Value As String)
            Attributes("ConfirmationMessage") = Value.Trim
        End Set
    End Property

    <Bindable(True), Category("Confirmation")> _
    Public Property ShowMessage() As Boolean
        Get
            If Len(Attributes("ShowMessage")) < 1 Then Attributes("ShowMessage") = _ShowConfMsg
            Return Attributes("ShowMessage")
        End Get
        Set(ByVal Value As Boolean)
            Attributes("ShowMessage") = Value
        End Set
    End Property

    <Bindable(True), Category("AdditionalJS"), Description("Name of a client-side function that returns a boolean. Precedes any client-side validation and confirmation message")> _
Public Property ClientSideFuncCall() As String
        Get
            ' An unset function reads as the empty string, which Render treats as skipping the
            ' first check.
            If Len(Attributes("AdditionalJS")) < 1 Then Attributes("AdditionalJS") = ""
            Return Attributes("AdditionalJS")
        End Get
        Set(ByVal Value As String)
            Attributes("AdditionalJS") = Value
        End Set
    End Property
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        Dim bCausesValidation As Boolean = CausesValidation
        Dim strFuncCall As String = ""
        If Len(ClientSideFuncCall) > 0 Then
            ' A bare name gets "()" so its result is tested, not the function object; a call
            ' such as "checkForm()" is inserted as written.
            strFuncCall = "if (!" & ClientSideFuncCall & IIf(InStr(ClientSideFuncCall, "(") > 0, "", "()") & ") { return false; } "
        End If
        ' Page_ClientValidate exists only when the page emits validator script, hence the typeof
        ' test.
        If CausesValidation Then strFuncCall &= " if (typeof(Page_ClientValidate) == 'function') {if (Page_ClientValidate() == false) { return false; }} "

        If ShowMessage Then
            strFuncCall &= " if (!confirm('" & Replace(ConfirmationMessage, "'", "\'") & "')) { return false; } "
        End If
        Attributes("OnClick") = strFuncCall
        ' Validation is already in onclick, so the base renders with CausesValidation off to avoid
        ' a second call, and the setting is then restored.
        CausesValidation = False
        MyBase.Render(writer)
        CausesValidation = bCausesValidation
    End Sub

End Class
