' A Literal that, at render time, turns a comma-separated hrefs list into link tags, each prefixed
' with the SkinPath session value, and emits them as its Text.
Imports System.ComponentModel
Imports System.Web.UI

<ToolboxData("<{0}:SkinResource runat=server></{0}:SkinResource>"), DefaultProperty("Text")>
Public Class SkinResource
    Inherits System.Web.UI.WebControls.Literal

    Private _rel As String
    Private _type As String
    Private _hrefs As String

    <Bindable(True), Category("SkinResource"), DefaultValue("stylesheet")>
    Public Property rel() As String
        Get
            Return _rel
        End Get
        Set(value As String)
            _rel = value
        End Set
    End Property

    <Bindable(True), Category("SkinResource"), DefaultValue("text/css")>
    Public Property type() As String
        Get
            Return _type
        End Get
        Set(value As String)
            _type = value
        End Set
    End Property

    <Bindable(True), Category("SkinResource")>
    Public Property hrefs() As String
        Get
            Return _hrefs
        End Get
        Set(value As String)
            _hrefs = value
        End Set
    End Property

    Protected Overrides Sub Render(writer As System.Web.UI.HtmlTextWriter)
        ' With no hrefs the Text is cleared, so any Text set in markup is not rendered.
        If Len(_hrefs) > 0 Then
            ' Defaults are applied here rather than in the field declarations, and they are
            ' written back into the fields.
            If Len(_rel) = 0 Then
                _rel = "stylesheet"
            End If
            If Len(_type) = 0 Then
                _type = "text/css"
            End If
            Dim s() As String = Split(_hrefs, ",")
            Dim res As String = ""
            ' A missing SkinPath converts to an empty prefix, so the hrefs are used as given.
            Dim sp As String = CStr(System.Web.HttpContext.Current.Session("SkinPath"))

            For ix As Integer = LBound(s) To UBound(s)
                s(ix) = Trim(s(ix))
                ' Blank entries are skipped: "a.css, ,b.css" with SkinPath "/skins/x/" gives links
                ' to /skins/x/a.css and /skins/x/b.css.
                If (Len(s(ix)) > 0) Then
                    res &= "<link href=""" & sp & s(ix) & """ type=""" & _type & """ rel=""" & _rel & """ />"
                End If
            Next
            Me.Text = res
        Else
            Me.Text = ""
        End If
        MyBase.Render(writer)
    End Sub

End Class
