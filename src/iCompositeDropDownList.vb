' A web control that combines a drop-down list, filled from a SQL query, with an optional
' free-text box that appears when a trailing "Other" item is chosen. Populate runs the query,
' binds the rows and appends the Other item, storing that item's index in an otindx attribute on
' the list. That attribute is the shared key: DetermineValue, SetValue, the server-side hide style
' and the client script emitted at render time all compare the list's selected index with it.
' Appearance settings are copied onto the child controls only in CreateChildControls, so they must
' be set before the children are created.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.Data.SqlClient

<DefaultProperty("ConnectionString"), ToolboxData("<{0}:iCompositeDropDownList runat=server></{0}:iCompositeDropDownList>")> _
Public Class iCompositeDropDownList
    Inherits WebControl
    Implements INamingContainer

    ''' <summary>
    ''' Holds the message of the last exception caught by Populate; a later successful call does not
    ''' clear it.
    ''' </summary>
    Private m_strErrorMsg As String
    ''' <summary>
    ''' Created with the control and never replaced, so the public items field and Populate always
    ''' work on the same list object.
    ''' </summary>
    Private ddlList As DropDownList = New System.Web.UI.WebControls.DropDownList
    Private _ddlListCssClass As String = ""
    Private _ddlListDataTextField As String
    Private _ddlListDataValueField As String
    Private _ddlListWidth As Unit
    Private _ddlListHeight As Unit
    Private txtOther As TextBox = New TextBox
    Private _bShowTxtOther As Boolean = True
    Private _bRtnTxtOtherTextAsSelVal As Boolean = True
    Private _txtOtherItemText As String = "Other"
    Private _txtOtherItemValue As String = "Other"
    Private _txtOtherCssClass As String = ""
    Private _txtOtherWidth As Unit
    Private _txtOtherHeight As Unit
    ''' <summary>
    ''' Chooses both the CSS property used to hide the text box and the values written to it:
    ''' Display gives display none, Visibility gives visibility hidden.
    ''' </summary>
    Private _txtOtherHideProperty As TextBoxHideOpt = TextBoxHideOpt.Visibility

    <Bindable(True), DefaultValue(""), Category("Data")> _
    Public Property SQLString() As String
        Get
            On Error Resume Next
            ' Len of a missing view-state entry is 0, so an unset or empty query reads back as
            ' Nothing rather than an empty string.
            If Len(ViewState("strSQL")) > 0 Then Return CStr(ViewState("strSQL"))
            Return Nothing
        End Get
        Set(ByVal Value As String)
            ViewState("strSQL") = Value
        End Set
    End Property

    <Bindable(True), DefaultValue(""), Category("Data")> _
    Public Property ConnectionString() As String
        Get
            On Error Resume Next
            ' A value set in code wins; otherwise the connection string is read by name from the
            ' application's configuration on every read.
            If Len(ViewState("connStr")) > 0 Then Return CStr(ViewState("connStr"))
            Return ConfigurationManager.ConnectionStrings("BizSense").ConnectionString()
            Return Nothing
        End Get
        Set(ByVal Value As String)
            ViewState("connStr") = Value
        End Set
    End Property

    ''' <summary>
    ''' A connection string set in code is kept in view state, which goes to the browser, so the page
    ''' is asked to encrypt it. Mono settles that before it restores a postback's state, hence Init.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        Page.RegisterRequiresViewStateEncryption()
        MyBase.OnInit(e)
    End Sub

    <Bindable(True), DefaultValue(""), Category("Data")> _
    Public Property ErrorMsg() As String
        Get
            Return m_strErrorMsg
        End Get
        Set(ByVal Value As String)
            m_strErrorMsg = Value
        End Set
    End Property

    <Bindable(True), DefaultValue(""), Category("Data")> _
    <Description("Returns the selected value from dropdownlist or textbox depending on settings and selected item")> _
    Public Property SelectedValue As String
        Get
            ' Children are ensured first so the list and text box exist before their state is read
            ' or written.
            EnsureChildControls()
            Return DetermineValue()
        End Get
        Set(ByVal value As String)
            EnsureChildControls()
            SetValue(value)
        End Set

    End Property

    <Bindable(False), DefaultValue(""), Category("DropDownList Appearance")> _
    <Description("Sets the dropdownlist's css class")> _
    Public Property DropDownListCssClass As String
        Get
            Return _ddlListCssClass
        End Get
        Set(ByVal value As String)
            _ddlListCssClass = value
        End Set

    End Property

    <Bindable(False), DefaultValue(""), Category("DropDownList Appearance")> _
    <Description("Sets the dropdownlist data text field")> _
    Public Property DataTextField As String
        Get
            Return _ddlListDataTextField
        End Get
        Set(ByVal value As String)
            _ddlListDataTextField = value
        End Set

    End Property

    <Bindable(False), DefaultValue(""), Category("DropDownList Appearance")> _
    <Description("Sets the dropdownlist data value field")> _
    Public Property DataValueField As String
        Get
            Return _ddlListDataValueField
        End Get
        Set(ByVal value As String)
            _ddlListDataValueField = value
        End Set

    End Property

    <Bindable(False), DefaultValue(""), Category("DropDownList Appearance")> _
    <Description("Sets the dropdownlist's width")> _
    Public Property DropDownListWidth As Unit
        Get
            Return _ddlListWidth
        End Get
        Set(ByVal value As Unit)
            _ddlListWidth = value
        End Set

    End Property

    <Bindable(False), DefaultValue(""), Category("DropDownList Appearance")> _
    <Description("Sets the dropdownlist's height")> _
    Public Property DropDownListHeight As Unit
        Get
            Return _ddlListHeight
        End Get
        Set(ByVal value As Unit)
            _ddlListHeight = value
        End Set

    End Property

    <Bindable(False), DefaultValue(""), Category("Textbox Appearance")> _
    <Description("Sets the 'Other' Textbox listitem text in the dropdownlist")> _
    Public Property DropDownListTextboxItemText As String
        Get
            Return _txtOtherItemText
        End Get
        Set(ByVal value As String)
            _txtOtherItemText = value
        End Set

    End Property

    <Bindable(False), DefaultValue(""), Category("Textbox Appearance")> _
    <Description("Sets the 'Other' Textbox listitem value in the dropdownlist")> _
    Public Property DropDownListTextboxItemValue As String
        Get
            Return _txtOtherItemValue
        End Get
        Set(ByVal value As String)
            _txtOtherItemValue = value
        End Set

    End Property

    <Bindable(False), DefaultValue("True"), Category("Textbox Appearance")> _
    <Description("Toggles whether the 'Other' Textbox listitem is shown in the dropdownlist")> _
    Public Property ShowTextbox As Boolean
        Get
            Return _bShowTxtOther
        End Get
        Set(ByVal value As Boolean)
            _bShowTxtOther = value
        End Set

    End Property

    <Bindable(False), DefaultValue(""), Category("Textbox Appearance")> _
    <Description("Sets whether textbox is hidden sing 'visiblility'(reserves space) or 'display'(does not reserve space)")> _
    Public Property TextboxHideProperty As TextBoxHideOpt
        Get
            Return _txtOtherHideProperty
        End Get
        Set(ByVal value As TextBoxHideOpt)
            _txtOtherHideProperty = value
        End Set

    End Property

    <Bindable(False), DefaultValue("True"), Category("Textbox Appearance")> _
    <Description("When true, the 'Other' Textbox's Text will be returned as the SelectedValue if active")> _
    Public Property ReturnTextboxTextAsSelectedValue As Boolean
        Get
            Return _bRtnTxtOtherTextAsSelVal
        End Get
        Set(ByVal value As Boolean)
            _bRtnTxtOtherTextAsSelVal = value
        End Set

    End Property

    <Bindable(False), DefaultValue(""), Category("Textbox Appearance")> _
    <Description("Sets the 'Other' Textbox css class")> _
    Public Property TextboxCssClass As String
        Get
            Return _txtOtherCssClass
        End Get
        Set(ByVal value As String)
            _txtOtherCssClass = value
        End Set

    End Property

    <Bindable(False), DefaultValue(""), Category("Textbox Appearance")> _
    <Description("Sets the 'Other' Textbox width")> _
    Public Property TextboxWidth As Unit
        Get
            Return _txtOtherWidth
        End Get
        Set(ByVal value As Unit)
            _txtOtherWidth = value
        End Set

    End Property

    <Bindable(False), DefaultValue(""), Category("Textbox Appearance")> _
    <Description("Sets the 'Other' Textbox height")> _
    Public Property TextboxHeight As Unit
        Get
            Return _txtOtherHeight
        End Get
        Set(ByVal value As Unit)
            _txtOtherHeight = value
        End Set

    End Property

    ''' <summary>
    ''' Exposes the inner list's item collection directly; it is captured when the control is
    ''' constructed and stays valid because ddlList is never reassigned.
    ''' </summary>
    Public items As ListItemCollection = ddlList.Items

    ''' <summary>
    ''' Returns True on success; on any exception it returns False and leaves the message in
    ''' ErrorMsg instead of throwing. AddRow puts a caller-supplied item at the top of the list.
    ''' </summary>
    Public Function Populate(Optional ByVal AddRow As Boolean = False, Optional ByVal RowDescription As String = "", Optional ByVal RowKey As String = "") As Boolean

        Dim ret As Boolean = True
        Dim objConn As SqlConnection = Nothing, sdr As SqlDataReader = Nothing

        Try

            'Ensure Child Controls
            EnsureChildControls()

            'Create DB Connection
            objConn = New SqlConnection(ConnectionString)

            'Create Command Object
            Dim objCmd As SqlCommand = New SqlCommand()
            objCmd.CommandText = SQLString
            objCmd.CommandType = CommandType.Text
            objCmd.Connection = objConn

            'Open Connection and Retrieve Data in Reader
            objConn.Open()
            sdr = objCmd.ExecuteReader()

            'Build Dropdown
            ddlList.DataTextField = _ddlListDataTextField
            ddlList.DataValueField = _ddlListDataValueField
            ' Clearing first lets Populate be called again without duplicating rows.
            ddlList.Items.Clear()
            ' DataBind reads straight from the open reader, so the reader stays open until binding
            ' ends and is closed only in Finally.
            ddlList.DataSource = sdr
            ddlList.DataBind()

            'If AddRow declared, add new row
            If AddRow = True Then
                ' Inserted after binding so it sits above the query rows, and before the Other
                ' item so Other stays last. Example: 3 rows plus AddRow give 4 items, Other
                ' becomes index 4 and otindx is "4".
                ddlList.Items.Insert(0, New ListItem(RowDescription, RowKey))
            End If

            'If switch is on, Add textbox
            If _bShowTxtOther = True Then
                ddlList.Items.Add(New ListItem(_txtOtherItemText, _txtOtherItemValue))
                ' Other is always appended last, so its index is Count - 1. The attribute is
                ' rendered on the select element, and the client toggle script compares
                ' selectedIndex against it with getAttribute.
                ddlList.Attributes.Add("otindx", CStr(ddlList.Items.Count - 1))
            End If

        Catch ex As Exception

            'Set Failure Flag and Error Message
            ret = False
            m_strErrorMsg = ex.Message

        Finally

            'Close Sdr, Cmd and Connection, also when the query or the binding failed
            If sdr IsNot Nothing Then sdr.Close()
            ' Closing here releases the connection whether the query, the binding or the item adds
            ' failed.
            If objConn IsNot Nothing Then objConn.Close()

        End Try
        Return ret

    End Function

    ''' <summary>
    ''' Returns the text box text only when the Other item is selected and both the show and
    ''' return-as-value switches are on; otherwise it returns the list's own selected value, which
    ''' for the Other item is the configured item value. The comparison between the integer index
    ''' and the string attribute relies on VB's implicit conversion.
    ''' </summary>
    Private Function DetermineValue() As String
        If ddlList.SelectedIndex = ddlList.Attributes("otindx") And _bShowTxtOther = True And _bRtnTxtOtherTextAsSelVal = True Then
            Return txtOther.Text
        Else
            Return ddlList.SelectedValue
        End If
    End Function

    ''' <summary>
    ''' A value that matches an item is selected directly; any other value is treated as free text.
    ''' Example: with items A, B and Other (otindx "2"), setting "Z" puts Z in the text box and
    ''' selects index 2. Populate must have run first so that the Other item and its attribute
    ''' exist.
    ''' </summary>
    Private Sub SetValue(ByVal Value As String)
        If ddlList.Items.FindByValue(Value) Is Nothing Then
            txtOther.Text = Value
            ddlList.SelectedIndex = ddlList.Attributes("otindx")
        Else
            ddlList.SelectedValue = Value
        End If
    End Sub

    Private Sub RegisterRequiredClientScripts()

        Dim strStartupScript As String
        ' The script body is built from the hide option, toggling either style.display or
        ' style.visibility, and focuses the text box when it is shown.
        strStartupScript = "function iCDDLToggleOther(ddlID, txtID) {" + _
                                " if (document.getElementById(ddlID).selectedIndex == document.getElementById(ddlID).getAttribute('otindx')) {" + _
                                " document.getElementById(txtID).style." & IIf(_txtOtherHideProperty = TextBoxHideOpt.Display, "display = ''", "visibility = ''") & "; document.getElementById(txtID).focus(); } " + _
                                "else {  " + " document.getElementById(txtID).style." & _
                                IIf(_txtOtherHideProperty = TextBoxHideOpt.Display, "display = 'none'", "visibility = 'hidden'") & _
                            ";	} }"
        ' Registering under a fixed type and key means the page emits the function once, even when
        ' it holds several of these controls.
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "iCDDLToggleOther", "<script>" & strStartupScript & "</script>")
    End Sub

    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        RegisterRequiredClientScripts()
        EnsureChildControls()
        MyBase.Render(output)
    End Sub

    Protected Overrides Sub CreateChildControls()

        'Create Dropdownlist
        ddlList.CssClass = _ddlListCssClass
        ' Fixed IDs make the children's client IDs predictable under this naming container, and
        ' the onchange handler passes those IDs to the script.
        ddlList.ID = "ddlList"
        ddlList.Width = _ddlListWidth
        ddlList.Height = _ddlListHeight

        'Add ER
        AddHandler ddlList.SelectedIndexChanged, AddressOf ddlListSelectedIndexChanged

        Me.Controls.Add(ddlList)


        ' When the switch is off, the text box is never added, so nothing renders for it and no
        ' onchange handler is attached.
        If _bShowTxtOther Then

            'Create Textbox
            txtOther.CssClass = _txtOtherCssClass
            txtOther.ID = "txtOther"
            txtOther.Width = _txtOtherWidth
            txtOther.Height = _txtOtherHeight

            'Add Textbox
            Me.Controls.Add(txtOther)

            'Add Attribute to DDL for OnChange
            ddlList.Attributes("onchange") = "iCDDLToggleOther(this.id,'" & txtOther.ClientID & "')"
        End If

        'Set Hide Properties
        txtOther.Style(System.Enum.GetName(GetType(TextBoxHideOpt), _txtOtherHideProperty)) = IIf(ddlList.SelectedIndex = ddlList.Attributes("otindx"), "", IIf(_txtOtherHideProperty = TextBoxHideOpt.Display, "none", "hidden"))

    End Sub

    ''' <summary>
    ''' Runs on a server postback after a selection change and recomputes the text box's hide style
    ''' the same way CreateChildControls does. The enum member name (Visibility or Display) is used
    ''' as the CSS property, set to empty when the Other index is selected and to hidden or none
    ''' otherwise, so the next render matches the new selection.
    ''' </summary>
    Sub ddlListSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        txtOther.Style(System.Enum.GetName(GetType(TextBoxHideOpt), _txtOtherHideProperty)) = IIf(ddlList.SelectedIndex = ddlList.Attributes("otindx"), "", IIf(_txtOtherHideProperty = TextBoxHideOpt.Display, "none", "hidden"))
    End Sub

    ''' <summary>
    ''' Member names are written verbatim as CSS property names by the hide-style code, so renaming
    ''' them changes the emitted style.
    ''' </summary>
    Public Enum TextBoxHideOpt
        Visibility
        Display
    End Enum

End Class
