' A Button whose click runs up to three client-side checks before it posts back: an optional page
' function, then the page's validators, then a confirm dialog. Render writes these checks into
' onclick in that order, and the first one that fails returns false, which stops the postback.
' Settings are kept in the Attributes collection, so their values, including defaults stored on
' first read, also render as HTML attributes on the tag.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.ComponentModel
Imports System.ComponentModel.Design
<DefaultProperty("Text"), _
ToolboxData("<{0}:ConfirmationButton runat=server></{0}:ConfirmationButton>")> _
Public Class ConfirmationButton
    Inherits Button

    Private _confMsg As String = "Are you sure?"
    Private _ShowConfMsg As Boolean = True

    <Bindable(True), Category("Confirmation")> _
    Public Property ConfirmationMessage() As String
        Get
            ' A missing attribute reads as Nothing, whose Len is 0, so an unset or empty message
            ' falls back to the field default, and that default is then stored.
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
            ' A bare function name, as the description asks, gets "()" so it is called; an
            ' expression that already holds a call, e.g. "checkForm()", is pasted in as it is.
            strFuncCall = "if (!" & ClientSideFuncCall & IIf(InStr(ClientSideFuncCall, "(") > 0, "", "()") & ") { return false; } "
        End If
        ' The typeof test keeps the click working on pages that emit no validation script.
        If CausesValidation Then strFuncCall &= " if (typeof(Page_ClientValidate) == 'function') {if (Page_ClientValidate() == false) { return false; }} "

        If ShowMessage Then
            strFuncCall &= " if (!confirm('" & Replace(ConfirmationMessage, "'", "\'") & "')) { return false; } "
        End If
        Attributes("OnClick") = strFuncCall
        ' Validation is already written into onclick, so CausesValidation is cleared while the
        ' base renders to keep it from adding its own validation call; the saved value is put back
        ' right after.
        CausesValidation = False
        MyBase.Render(writer)
        CausesValidation = bCausesValidation
    End Sub

End Class
