' An ImageButton with the same client-side click gate as the other confirmation buttons: an
' optional page function, then client validation, then a confirm dialog, each able to cancel the
' postback by making onclick return false. It can also show a separate image while disabled. Its
' settings live in the Attributes collection, so stored defaults and the disabled image path
' render as attributes of the image tag.
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Web.UI.Design
<DefaultProperty("Text"), _
ToolboxData("<{0}:ConfirmationImageButton runat=server></{0}:ConfirmationImageButton>")> _
Public Class ConfirmationImageButton
    Inherits ImageButton
    Private _confMsg As String = "Are you sure?"
    Private _ShowConfMsg As Boolean = True

    <Bindable(True), Category("Confirmation")> _
    Public Property ConfirmationMessage() As String
        Get
            If Len(Attributes("ConfirmationMessage")) < 1 Then Attributes("ConfirmationMessage") = _confMsg
            Return Attributes("ConfirmationMessage")
        End Get
        Set(ByVal Value As String)
            Attributes("ConfirmationMessage") = Value.Trim
        End Set
    End Property

    <Bindable(True), Category("Appearance"), _
        Editor(GetType(System.Web.UI.Design.ImageUrlEditor), GetType(System.Drawing.Design.UITypeEditor))> _
      Public Property DisabledImageURL() As String
        Get
            Return Attributes("DisabledImageURL")
        End Get
        Set(ByVal Value As String)
            Attributes("DisabledImageURL") = Value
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
            ' A bare function name gets "()" so its result counts; an expression that already
            ' holds a call, e.g. "checkForm()", is used verbatim.
            strFuncCall = "if (!" & ClientSideFuncCall & IIf(InStr(ClientSideFuncCall, "(") > 0, "", "()") & ") { return false; } "
        End If
        If CausesValidation Then strFuncCall &= " if (typeof(Page_ClientValidate) == 'function') {if (Page_ClientValidate() == false) { return false; }} "

        If ShowMessage Then
            ' Single quotes in the message are escaped so they stay inside the JavaScript string
            ' literal, e.g. Don't becomes confirm('Don\'t').
            strFuncCall &= " if (!confirm('" & Replace(ConfirmationMessage, "'", "\'") & "')) { return false; } "
        End If
        ' With ClientSideFuncCall "checkForm" and both flags on, onclick runs checkForm(), then
        ' Page_ClientValidate, then confirm; only when all pass does the click fall through to the
        ' normal postback.
        Attributes("OnClick") = strFuncCall
        ' When disabled, the image URL is replaced by DisabledImageURL just before the base
        ' renders it.
        If Not Enabled Then ImageUrl = DisabledImageURL
        ' onclick already calls Page_ClientValidate, so the base renders with CausesValidation off
        ' to avoid a second validation call; the original setting is restored afterwards.
        CausesValidation = False
        MyBase.Render(writer)
        CausesValidation = bCausesValidation
    End Sub

End Class
