' A single-click button with a confirm dialog added. The onclick script runs the optional client
' function, then client validation, then the confirmation, and only after all of them pass shows
' the wait text, disables the button and posts back. ConfirmationMessage, WaitMessage, ShowMessage
' and the function name live in the Attributes collection, so each also renders on the button's
' tag.
Imports System.ComponentModel
Imports System.Web.UI

<DefaultProperty("Text")>
<ToolboxData("<{0}:SingleClickConfirmationButton runat=server></{0}:SingleClickConfirmationButton>")>
Public Class SingleClickConfirmationButton
    Inherits System.Web.UI.WebControls.Button

    Dim _confMsg As String = "Are you sure?"
    Dim _ShowConfMsg As Boolean = True
    Dim _WaitMessage As String = "Please wait"

    <Bindable(True)>
    <Category("Confirmation")>
    Public Property ConfirmationMessage As String
        Get
            ' An empty value falls back to "Are you sure?", and that default is stored back into
            ' the attribute.
            If Len(Me.Attributes("ConfirmationMessage")) < 1 Then Me.Attributes("ConfirmationMessage") = _confMsg
            Return Me.Attributes("ConfirmationMessage")
        End Get
        Set(value As String)
            Me.Attributes("ConfirmationMessage") = value.Trim
        End Set
    End Property

    <Bindable(True)>
    <Category("SingleClick")>
    Public Property WaitMessage As String
        Get
            If Len(Me.Attributes("WaitMessage")) < 1 Then Me.Attributes("WaitMessage") = _WaitMessage
            Return Me.Attributes("WaitMessage")
        End Get
        Set(value As String)
            Me.Attributes("WaitMessage") = value.Trim
        End Set
    End Property

    <Bindable(True)>
    <Category("Confirmation")>
    Public Property ShowMessage As Boolean
        Get
            ' The flag is stored as the text "True" or "False" and CBool turns it back; an unset
            ' attribute means True.
            If Len(Me.Attributes("ShowMessage")) < 1 Then Me.Attributes("ShowMessage") = _ShowConfMsg
            Return CBool(Me.Attributes("ShowMessage"))
        End Get
        Set(value As Boolean)
            Me.Attributes("ShowMessage") = value
        End Set
    End Property

    <Bindable(True)>
    <Category("AdditionalJS")>
    <Description("Name of a client-side function that returns a boolean. Precedes any client-side validation and confirmation message")>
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
        ' A name without "(" has "()" appended before it is negated, so "check" is called as
        ' "check()".
        If Len(ClientSideFuncCall) > 0 Then strClientFunc = "if (!" & ClientSideFuncCall & IIf(InStr(ClientSideFuncCall, "(") > 0, "", "()") & ") { return false; } "
        If CausesValidation Then strClientFunc &= " if (typeof(Page_ClientValidate) == 'function') {if (Page_ClientValidate() == false) { return false; }} "
        ' Cancelling the dialog returns false before the button is disabled, so the button stays
        ' usable; single quotes in the message are escaped as \'.
        If ShowMessage Then strClientFunc &= " if (!confirm('" & Replace(ConfirmationMessage, "'", "\'") & "')) { return false; } "
        Me.Attributes("OnClick") = strClientFunc & " this.value = '" & Replace(WaitMessage, "'", "\'") & "';this.disabled = true;" & Me.Page.ClientScript.GetPostBackEventReference(Me, "") & ";"
        ' Base rendering runs with validation off so that only this script drives client
        ' validation; the saved value is restored for the postback's server-side checks.
        CausesValidation = False
        MyBase.Render(writer)
        CausesValidation = bCausesValidation
    End Sub


End Class
