Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

''' <summary>
''' A server control that keeps the scroll position of one page element across postbacks. Its two
''' hidden inputs are child controls that carry the element's scrollTop and scrollLeft to the server
''' and back. During Render it registers a startup script. That script saves the element's offsets
''' into the inputs as the user scrolls, clicks or types, and restores them on window.onload from
''' the values that were posted back.
''' </summary>
<ToolboxData("<{0}:ScrollMem runat=server></{0}:ScrollMem>"), _
DefaultProperty("Text")> _
Public Class ScrollMem
    Inherits WebControl
    Implements INamingContainer

#Region "Properties"
    ''' <summary>
    ''' When false, the restore function leaves out the scrollTop assignment, but the save function
    ''' still records the vertical offset.
    ''' </summary>
    Private _TrackScrollTop As Boolean = True
    <Bindable(True), Category("Behaviour")> Public Property TrackScrollTop As Boolean
        Get
            Return _TrackScrollTop
        End Get
        Set(ByVal value As Boolean)
            _TrackScrollTop = value
        End Set
    End Property
    Private _TrackScrollLeft As Boolean = True
    <Bindable(True), Category("Behaviour")> Public Property TrackScrollLeft As Boolean
        Get
            Return _TrackScrollLeft
        End Get
        Set(ByVal value As Boolean)
            _TrackScrollLeft = value
        End Set
    End Property
    ''' <summary>
    ''' Passed unchanged to getElementById, so it must be the element's client-side id.
    ''' </summary>
    Private _TrackElementID As String
    <Bindable(True), Category("Behaviour")> Public Property TrackElementID As String
        Get
            Return _TrackElementID
        End Get
        Set(ByVal value As String)
            _TrackElementID = value
        End Set
    End Property
#End Region

#Region "Inital control setup"
    ''' <summary>
    ''' The hidden inputs post the offsets back, and ASP.NET reloads the posted values into them, so
    ''' the load function can read them.
    ''' </summary>
    Private hidScrollTop As HtmlInputHidden = New HtmlInputHidden
    Private hidScrollLeft As HtmlInputHidden = New HtmlInputHidden
    ''' <summary>
    ''' Because the control implements INamingContainer, these fixed IDs become unique ClientIDs,
    ''' prefixed by this control's ID.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        ' Setup child controls
        hidScrollTop.ID = "hidScrollTop"
        hidScrollLeft.ID = "hidScrollLeft"
        ' Add child controls
        Me.Controls.Add(hidScrollTop)
        Me.Controls.Add(hidScrollLeft)
    End Sub

#End Region

#Region "Rendering"
    Protected Overrides Sub Render(writer As System.Web.UI.HtmlTextWriter)
        ' Register client script function
        Dim strEL As String = "document.getElementById('" & _TrackElementID & "')"
        Dim strST_EL As String = "document.getElementById('" & hidScrollTop.ClientID & "')"
        Dim strSL_EL As String = "document.getElementById('" & hidScrollLeft.ClientID & "')"
        ' Script names are prefixed with the control ID so two ScrollMem controls with different
        ' IDs on one page do not overwrite each other's functions.
        Dim SaveScrollFunc As String = Me.ID & "_SMSSP"
        Dim RestoreScrollFunc As String = Me.ID & "_SMLSP"
        Dim oldOnLoadVar As String = Me.ID & "_HJK"
        ' The save function always copies both offsets, while the restore body depends on the
        ' flags; with TrackScrollLeft False, only the scrollTop assignment remains. The onscroll,
        ' onclick and onkeypress handlers are assigned directly, so they replace any handlers
        ' already on the element.
        Dim scriptBody As String = "function " & SaveScrollFunc & "() {" & _
                                    "var scrollY;" & _
                                    "var scrollX;" & _
                                    "scrollY = " & strEL & ".scrollTop;" & _
                                    "scrollX = " & strEL & ".scrollLeft;" & _
                                    strST_EL & ".value = scrollY;" & _
                                    strSL_EL & ".value = scrollX;" & _
                                    "}" & _
                                    "function " & RestoreScrollFunc & "() { " & _
                                    IIf(TrackScrollTop, strEL & ".scrollTop = " & strST_EL & ".value;", "") & _
                                    IIf(TrackScrollLeft, strEL & ".scrollLeft = " & strSL_EL & ".value;", "") & _
                                    "}" & _
                                    strEL & ".onscroll = " & SaveScrollFunc & ";" & _
                                    strEL & ".onclick = " & SaveScrollFunc & ";" & _
                                    strEL & ".onkeypress = " & SaveScrollFunc & ";" & _
                                    "if (window.onload) {" & vbNewLine & _
                                    "var " & oldOnLoadVar & " = window.onload;" & vbNewLine & _
                                    "window.onload = function() {" & vbNewLine & _
                                    oldOnLoadVar & "();" & vbNewLine & _
                                    RestoreScrollFunc & "();}" & vbNewLine & _
                                    "} else { window.onload = " & RestoreScrollFunc & "; }"
        ' A startup script goes at the end of the form, so the element should already exist when
        ' the script runs. If window.onload is already set, it is wrapped so the earlier handler
        ' runs first and the restore runs after it.
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "scrollDetect" & Me.ID, "<script>" & scriptBody & "</script>")
        ' This makes sure the hidden inputs are in Controls before the base render writes them
        ' out.
        EnsureChildControls()
        MyBase.Render(writer)
    End Sub

#End Region

End Class
