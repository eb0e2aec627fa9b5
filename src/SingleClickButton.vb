' A button whose rendered onclick script runs an optional client check and then client validation.
' If both pass, it shows a wait message, disables itself and posts back, so each click submits
' only once.
Imports System.ComponentModel
Imports System.Web.UI

<ToolboxData("<{0}:SingleClickButton runat=server></{0}:SingleClickButton>")>
<DefaultProperty("Text")>
Public Class SingleClickButton
    Inherits System.Web.UI.WebControls.Button

    Dim _WaitMessage As String = "Please wait"

    <Bindable(True)>
    <Category("SingleClick")>
    Public Property WaitMessage As String
        Get
            ' An empty attribute gets the default written back into it, so the default also
            ' renders on the tag.
            If Len(Me.Attributes("WaitMessage")) < 1 Then Me.Attributes("WaitMessage") = _WaitMessage
            Return Me.Attributes("WaitMessage")
        End Get
        Set(value As String)
            Me.Attributes("WaitMessage") = value.Trim()
        End Set
    End Property

    <Bindable(True)>
    <Category("AdditionalJS")>
    <Description("Name of a client-side function that returns a boolean. Precedes any client-side validation")>
    Public Property ClientSideFuncCall As String
        Get
            If Len(Me.Attributes("AdditionalJS")) < 1 Then Me.Attributes("AdditionalJS") = ""
            Return Me.Attributes("AdditionalJS")
        End Get
        Set(value As String)
            Me.Attributes("AdditionalJS") = value
        End Set
    End Property

    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        Dim bCausesValidation As Boolean = CausesValidation
        Dim strClientFunc As String = ""
        ' A bare name gets "()" appended: "checkForm" becomes "if (!checkForm()) { return false;
        ' }", while "checkForm(1)" is kept as written.
        If Len(ClientSideFuncCall) > 0 Then strClientFunc = "if (!" & ClientSideFuncCall & IIf(InStr(ClientSideFuncCall, "(") > 0, "", "()") & ") { return false; } "
        If CausesValidation Then strClientFunc &= " if (typeof(Page_ClientValidate) == 'function') {if (Page_ClientValidate() == false) { return false; }} "
        ' The postback is called explicitly because a disabled button is not sent as the form's
        ' submitter; single quotes are escaped, so "Don't" becomes Don\'t.
        Me.Attributes("OnClick") = strClientFunc & " this.value = '" & Replace(WaitMessage, "'", "\'") & "';this.disabled = true;" & Me.Page.ClientScript.GetPostBackEventReference(Me, "") & ";"
        ' Validation is off only while the base renders, so Button adds no validation script of
        ' its own; the saved value is restored afterwards for server-side validation.
        CausesValidation = False
        MyBase.Render(writer)
        CausesValidation = bCausesValidation
    End Sub

End Class
