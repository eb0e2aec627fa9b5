Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Configuration
Imports System.Collections.Generic
Imports System.Text

''' <summary>
''' A WebControl made of four children: a visible text box the user types in, a hidden text box
''' whose change drives the lookup, a hidden field holding the selected key, and a hidden button
''' that raises Change. A lookup answers the browser directly with "display;key" lines and ends the
''' response instead of rendering the page.
''' </summary>
<ToolboxData("<{0}:AdvAutoCompleteTextBox runat=server></{0}:AdvAutoCompleteTextBox>"), DefaultProperty("Text")> _
Public Class AdvAutoCompleteTextBox
    Inherits WebControl
    Implements INamingContainer

    ''' <summary>
    ''' One line of the lookup reply. For example, a row with Display "Apple" and KeyField 12
    ''' becomes "Apple;12" plus a line feed. OnDataBinding trims the final line feed.
    ''' </summary>
    Private Shared ReadOnly _FormatString As String = "{0};{1}" & vbLf

    ''' <summary>
    ''' The appSettings key read by ScriptPath when no path has been set in code.
    ''' </summary>
    Private Shared ReadOnly _WCScriptPath As String = "AutoCompleteTextBox.ScriptPath"
    ''' <summary>
    ''' The appSettings key read by BzImgPath when no image path has been set in code.
    ''' </summary>
    Private Shared ReadOnly _WCBzImgPath As String = "AutoCompleteTextBox.BzImgPath" 'to avoid conflict with web.config key names
    ''' <summary>
    ''' Nothing means the path falls back to configuration, then to the built-in default.
    ''' </summary>
    Private _scriptPath As String = Nothing
    Private _bzImgPath As String = Nothing
    ''' <summary>
    ''' Held only in a field, not in view state, so it lasts for the current request only. The
    ''' DataSource setter accepts only Nothing, IListSource or IEnumerable.
    ''' </summary>
    Dim _dataSource As Object = Nothing
    ''' <summary>
    ''' The visible text box. Its text is both what the user sees and the pattern matched in the
    ''' lookup query.
    ''' </summary>
    Dim actb As New TextBox
    ''' <summary>
    ''' Hidden by style in Render. AutoPostBack maps to its Visible flag, and its click is what
    ''' raises Change.
    ''' </summary>
    Dim WithEvents btn As New Button
    ''' <summary>
    ''' Hidden text box whose TextChanged runs TextBox_Change. CreateChildControls starts it at 0.
    ''' </summary>
    Dim WithEvents actbpb As New TextBox
    ''' <summary>
    ''' Holds the key of the chosen item. KeyField reads and writes it, and Render checks it to
    ''' style a preselected value.
    ''' </summary>
    Dim hfld As New HtmlInputHidden

    Public Delegate Sub ChangeEventHandler(ByVal Sender As Object, ByVal E As EventArgs)
    ''' <summary>
    ''' Raised only through btn_Click, so it fires only when the hidden button posts back.
    ''' </summary>
    Public Event Change As ChangeEventHandler

    Public Property ScriptPath() As String
        Get
            ' A path set in code wins. ResolveUrl turns a "~/" path into one relative to the
            ' application.
            If _scriptPath IsNot Nothing Then Return ResolveUrl(_scriptPath)

            Try
                ' When the key is absent, ResolveUrl receives Nothing and throws, so control falls
                ' through to the default script location.
                Return ResolveUrl(ConfigurationManager.AppSettings(_WCScriptPath))
            Catch
                Try
                    Return ResolveUrl("~/Scripts/AutoCompleteTextBox.js")
                Catch
                    Return Nothing
                End Try
            End Try
        End Get
        Set(ByVal Value As String)
            _scriptPath = Value
        End Set
    End Property

    <Category("Behavior"), Bindable(True)> _
    Public Property AutoPostBack() As Boolean
        Get
            EnsureChildControls()
            ' The setting lives on the button itself. When it is False, the button is not rendered
            ' and cannot post back.
            Return btn.Visible
        End Get
        Set(ByVal Value As Boolean)
            EnsureChildControls()
            btn.Visible = Value
        End Set
    End Property
    Public Property BzImgPath() As String
        Get
            ' Resolved in the same order as ScriptPath: code value, then appSettings, then the
            ' default wait image.
            If _bzImgPath IsNot Nothing Then Return ResolveUrl(_bzImgPath)

            Try
                Return ResolveUrl(ConfigurationManager.AppSettings(_WCBzImgPath))
            Catch
                Try
                    Return ResolveUrl("~/styles/default/images/wait.gif")
                Catch
                    Return Nothing
                End Try
            End Try
        End Get
        Set(ByVal Value As String)
            _bzImgPath = Value
        End Set
    End Property

    Public Property JSObjName() As String
        Get
            On Error Resume Next
            ' An unset key yields Nothing. OnInit stores "AutoCompleteTextBox" when the name is
            ' empty, so the name is normally set by render time.
            Return ViewState("JSObjName")

            Return "AutoCompleteTextBox"
        End Get
        Set(ByVal Value As String)
            ViewState("JSObjName") = Value
        End Set
    End Property

    Public Property Text() As String
        Get
            EnsureChildControls()
            Return actb.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            actb.Text = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting a non-empty key also looks up its display text. Setting an empty key clears both the
    ''' text and the key.
    ''' </summary>
    Public Property KeyField() As String
        Get
            EnsureChildControls()
            Return hfld.Value
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            hfld.Value = Value
            ' Len counts Nothing as 0, so Nothing and "" both take the clearing branch.
            If Len(hfld.Value) > 0 Then
                GetDisplayData()
            Else
                actb.Text = ""
                hfld.Value = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fills the text box for a key already in hfld. It reads strDisplay from strDirectAssignFrom
    ''' rather than strFrom, matching strKeyField against the key. When the query returns nothing,
    ''' both text and key are cleared, so an unknown key leaves the control empty.
    ''' </summary>
    Private Sub GetDisplayData()
        Dim SQL As String, tbl As DataTable
        SQL = "SELECT TOP 1 " & strDisplay & " AS Display FROM " & strDirectAssignFrom & " WHERE " & strKeyField & " = " & iControls.SQLQuotes(hfld.Value, iControls.DBType.DBStringN)
        tbl = New DataTable
        ' A result above zero is taken to mean a row was loaded, which makes Rows(0) available.
        If ExecSQLDRCustom(SQL, tbl, connStr, 240) > 0 Then
            ' NZStr maps a missing display value to an empty string.
            actb.Text = NZStr(tbl.Rows(0).Item("Display"), "")
        Else
            actb.Text = ""
            hfld.Value = ""
        End If
    End Sub
    <Category("DataBase"), Bindable(False)> _
    Public Property connStr() As String
        Get
            On Error Resume Next
            ' A connection string set in code is preferred. Otherwise the named connection string
            ' from configuration is used.
            If Len(ViewState("connStr")) > 0 Then Return ViewState("connStr")
            Return ConfigurationManager.ConnectionStrings("CydeVio").ConnectionString

            Return Nothing
        End Get
        Set(ByVal value As String)
            ViewState("connStr") = value
        End Set
    End Property
    <Bindable(False), Category("DataBase")> _
    Public Property strFrom() As String
        Get
            On Error Resume Next
            Return ViewState("strFrom")

            Return Nothing
        End Get
        Set(ByVal value As String)
            ViewState("strFrom") = value
        End Set
    End Property
    <Category("DataBase"), Bindable(False)> _
    Public Property strDirectAssignFrom() As String
        Get
            On Error Resume Next
            Return ViewState("strDirectAssignFrom")

            Return Nothing
        End Get
        Set(ByVal value As String)
            ViewState("strDirectAssignFrom") = value
        End Set
    End Property
    <Bindable(False), Category("DataBase")> _
    Public Property strWhere() As String
        Get
            On Error Resume Next
            Return ViewState("strWhere")

            Return Nothing
        End Get
        Set(ByVal value As String)
            ViewState("strWhere") = value
        End Set
    End Property
    <Category("DataBase"), Bindable(False)> _
    Public Property strKeyField() As String
        Get
            On Error Resume Next
            Return ViewState("strKeyField")

            Return Nothing
        End Get
        Set(ByVal value As String)
            ViewState("strKeyField") = value
        End Set
    End Property
    <Category("DataBase"), Description("Define the number of result return. Default 10"), Bindable(False)> _
    Public Property ResultReturn() As Integer
        Get
            ' Reads 0 when unset, but OnInit stores 10 first, so the lookup normally asks for TOP
            ' 10.
            Return NZInt(ViewState("ResultReturn"), 0)
        End Get
        Set(ByVal value As Integer)
            ViewState("ResultReturn") = value
        End Set
    End Property
    <Category("DataBase"), Description("The single data field that is going to be displayed (match against) in the textbox or autocomplete")> _
    <Bindable(False)> _
    Public Property strDisplay() As String
        Get
            On Error Resume Next
            Return ViewState("strDisplay")

            Return Nothing
        End Get
        Set(ByVal value As String)
            ViewState("strDisplay") = value
        End Set
    End Property
    <Category("DataBase"), Description("The ORDER BY field clause - for the autocomplete box, can have comma delimited multiple fields (Exclude the ORDER BY keyword). Leave blank for default behaviour (ORDER BY strDisplay)")> _
    <Bindable(False)> _
    Public Property strOrderBy() As String
        Get
            On Error Resume Next
            Return ViewState("strOrderBy")

            Return Nothing
        End Get
        Set(ByVal value As String)
            ViewState("strOrderBy") = value
        End Set
    End Property
    ''' <summary>
    ''' Front builds "text%". Anywhere builds "%text%". AnywhereAnyOrder requires each
    ''' space-separated word to appear somewhere, in any order.
    ''' </summary>
    Public Enum Matching
        Anywhere = 0
        Front = 1
        AnywhereAnyOrder = 2
    End Enum
    <Bindable(False), Category("DataBase")> _
    Public Property Match() As Matching
        Get
            On Error Resume Next
            ' An unset entry has length 0 and means Anywhere.
            If Len(ViewState("Matching")) = 0 Then
                Return Matching.Anywhere
            Else
                Return ViewState("Matching")
            End If

            Return Matching.Anywhere
        End Get
        Set(ByVal value As Matching)
            ViewState("Matching") = value
        End Set
    End Property
    Public Property NoSelectionCssClass() As String
        Get
            Return ViewState("NoSelectionCssClass")
        End Get
        Set(ByVal value As String)
            ViewState("NoSelectionCssClass") = value
        End Set
    End Property
    Public Property ItemSelectedCssClass() As String
        Get
            Return ViewState("ItemSelectedCssClass")
        End Get
        Set(ByVal value As String)
            ViewState("ItemSelectedCssClass") = value
        End Set
    End Property
    Public Property ListItemCssClass() As String
        Get
            Return ViewState("listItemCssClass")
        End Get
        Set(ByVal value As String)
            ViewState("listItemCssClass") = value
        End Set
    End Property
    Public Property ListItemHoverCssClass() As String
        Get
            Return ViewState("listItemHoverCssClass")
        End Get
        Set(ByVal value As String)
            ViewState("listItemHoverCssClass") = value
        End Set
    End Property

    <Bindable(True), DefaultValue(CType(Nothing, String)), DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public Overridable Property DataSource() As Object 
        Get
            Return Me._dataSource
        End Get
        Set(ByVal value As Object)
            ' Nothing is allowed; any other value must be an IListSource or an IEnumerable.
            If ((value IsNot Nothing) AndAlso (Not TypeOf value Is IListSource)) AndAlso (Not TypeOf value Is IEnumerable) Then
                Throw New ArgumentException("Invalid_DataSource_Type: " & Me.ID)
            End If
            Me._dataSource = value
        End Set
    End Property

    ''' <summary>
    ''' Private. TextBox_Change sets it to "KeyField" just before binding the lookup table.
    ''' </summary>
    Private Property DataValueField() As String
        Get
            Dim o As Object = Me.ViewState.Item("DataValueField")
            If (o IsNot Nothing) Then
                Return CStr(o)
            End If
            Return String.Empty
        End Get
        Set(ByVal value As String)
            Me.ViewState.Item("DataValueField") = value
        End Set
    End Property

    ''' <summary>
    ''' Private. TextBox_Change sets it to "Display", the column alias used in the lookup query.
    ''' </summary>
    Private Property DataTextField() As String
        Get
            Dim o As Object = Me.ViewState.Item("DataTextField")
            If (o IsNot Nothing) Then
                Return CStr(o)
            End If
            Return String.Empty
        End Get
        Set(ByVal value As String)
            Me.ViewState.Item("DataTextField") = value
        End Set
    End Property

    ''' <summary>
    ''' Empty unless set, in which case display values are passed to DataBinder unformatted.
    ''' </summary>
    Private Property DataTextFormatString() As String
        Get
            Dim o As Object = Me.ViewState.Item("DataTextFormatString")
            If (o IsNot Nothing) Then
                Return CStr(o)
            End If
            Return String.Empty
        End Get
        Set(ByVal value As String)
            Me.ViewState.Item("DataTextFormatString") = value
        End Set
    End Property
    <DefaultValue("")> Public Overridable Property DataMember() As String
        Get
            Dim o As Object = Me.ViewState.Item("DataMember")
            If (o IsNot Nothing) Then
                Return CStr(o)
            End If
            Return String.Empty
        End Get
        Set(ByVal value As String)
            Me.ViewState.Item("DataMember") = value
        End Set
    End Property
    ''' <summary>
    ''' When this or AdditionalRowKey is non-empty, an extra row is added to every lookup that found
    ''' matches. An empty part is stored as DBNull.
    ''' </summary>
    Public Property AdditionalRowDisplay() As String
        Get
            On Error Resume Next
            Return ViewState("AdditionalRowText")
            Return Nothing
        End Get
        Set(ByVal value As String)
            ViewState("AdditionalRowText") = value
        End Set
    End Property
    Public Property AdditionalRowKey() As String
        Get
            On Error Resume Next
            Return ViewState("AdditionalRowValue")
            Return Nothing
        End Get
        Set(ByVal value As String)
            ViewState("AdditionalRowValue") = value
        End Set
    End Property
    Public Enum Position As Integer
        First = 0
        Last = 1
    End Enum
    Public Property AdditionalRowPosition() As Position
        Get
            On Error Resume Next
            ' Defaults to Last when nothing is stored.
            If ViewState("AdditionalRowPosition") IsNot Nothing Then Return ViewState("AdditionalRowPosition")
            Return Position.Last
        End Get
        Set(ByVal value As Position)
            ViewState("AdditionalRowPosition") = value
        End Set
    End Property


    ''' <summary>
    ''' The client IDs below are passed to the script constructor in Render. EnsureChildControls
    ''' makes sure the child exists before its ID is read.
    ''' </summary>
    Public ReadOnly Property Actb_ClientID() As String
        Get
            EnsureChildControls()
            Return actb.ClientID
        End Get
    End Property

    Public ReadOnly Property Actbpb_ClientID() As String
        Get
            EnsureChildControls()
            Return actbpb.ClientID
        End Get
    End Property

    Public ReadOnly Property hfld_ClientID() As String
        Get
            EnsureChildControls()
            Return hfld.ClientID
        End Get
    End Property

    Public ReadOnly Property PBbtn_ClientID() As String
        Get
            EnsureChildControls()
            Return btn.ClientID
        End Get
    End Property

    'ACTB.JsID is the object that represent the current control
    Public ReadOnly Property JsID() As String
        Get
            ' For example, a UniqueID of "ctl00:Acb1" gives "ctl00_Acb1_Js", the global JavaScript
            ' variable for this instance.
            Return Me.UniqueID.Replace(":", "_") & "_Js"
        End Get
    End Property

    Public ReadOnly Property DivId() As String
        Get
            Return Me.UniqueID.Replace(":", "_") & "_Div"
        End Get
    End Property

    Public ReadOnly Property ImgId() As String
        Get
            Return Me.UniqueID.Replace(":", "_") & "_Img"
        End Get
    End Property

    ''' <summary>
    ''' The name of the variable that keeps the page's previous window.onload handler, so it can
    ''' still be called.
    ''' </summary>
    Private ReadOnly Property HijackId() As String
        Get
            Return Me.UniqueID.Replace(":", "_") & "_HJ"
        End Get
    End Property
    ''' <summary>
    ''' The name of the per-instance function that builds the script object on load.
    ''' </summary>
    Private ReadOnly Property OnloadId() As String
        Get
            Return Me.UniqueID.Replace(":", "_") & "_OL"
        End Get
    End Property

    <Description("JScript that is to be append to this control. For expandability purpose."), Bindable(False)> Public Property AppendScript() As String
        Get
            On Error Resume Next
            ' Inserted at the end of the onload function, so it runs after the script object
            ' exists.
            Return ViewState("JScript")

            Return Nothing
        End Get
        Set(ByVal value As String)
            ViewState("JScript") = value
        End Set
    End Property

    'Render the whole input controls plus javascript initialisation
    'of this control.
    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        EnsureChildControls()

        Dim script As String

        ' Width and Height are kept under their own view state keys and applied to the inner text
        ' box rather than the outer element.
        If Me.Width.Value > 0 Then
            actb.Style("width") = Me.Width.ToString
        End If
        If Me.Height.Value > 0 Then actb.Style("height") = Me.Height.ToString

        ' Kept hidden by style even when rendered. It is only reached by the client script.
        btn.Style.Add("display", "none")  'for new position
        ' Emits the list container, the hidden wait image, and an onload function that constructs
        ' the script object. The eight constructor arguments are passed in a fixed order; the
        ' sixth is always an empty string. CSS class names are then set on the new object.
        script = "<div id='" & DivId & "'></div>" _
            & "<img id='" & ImgId & "' src='" & Me.BzImgPath & "' style='display:none;' alt='wait'></img>" & vbCrLf _
            & "<script>" & vbCrLf _
                & "var " & Me.JsID & ";" & vbCrLf _
                & "function " & Me.OnloadId & "() {" & vbCrLf _
                 & Me.JsID & " = new " _
                 & Me.JSObjName _
                 & "('" & Me.Actb_ClientID _
                 & "','" & Me.Actbpb_ClientID _
                 & "','" & Me.hfld_ClientID _
                 & "','" & Me.PBbtn_ClientID _
                 & "','" & Me.DivId _
                 & "','','" & Me.JsID _
                 & "','" & Me.ImgId & "');" & vbCrLf _
                & Me.JsID & ".ListItemClass='" & Me.ListItemCssClass & "';" & vbCrLf _
                & Me.JsID & ".ListItemHoverClass='" & Me.ListItemHoverCssClass & "';" & vbCrLf _
                & Me.JsID & ".NoSelectionClass='" & Me.NoSelectionCssClass & "';" & vbCrLf _
                & Me.JsID & ".SelectedItemClass='" & Me.ItemSelectedCssClass & "';" & vbCrLf
        ' A key is already chosen, for example after KeyField was set, so the text box gets its
        ' selected styling at load.
        If Len(hfld.Value) > 0 Then
            script = script & Me.JsID & ".SetTextBoxCss();" & vbCrLf
        End If
        'Add Appendscript here
        script = script & Me.AppendScript        
        ' Chains onto any existing window.onload: the earlier handler runs first, then this
        ' control's. Each instance on the page adds one more link.
        script = script & "}" & vbCrLf _
            & "if (window.onload) {" & vbCrLf _
            & "var " & Me.HijackId & " = window.onload;" & vbCrLf _
            & "window.onload = function() {" & vbCrLf _
            & Me.HijackId & "();" & vbCrLf _
            & Me.OnloadId & "();}" & vbCrLf _
            & "} else { window.onload = " & Me.OnloadId & "; }" & vbCrLf _
            & "</script>"
        ' Keyed by UniqueID, so each instance registers its startup script once.
        Page.ClientScript.RegisterStartupScript(Me.GetType(), Me.UniqueID, script)
        ' Turns off the browser's own form autocomplete so it does not cover the suggestion list.
        actb.Attributes.Add("AutoComplete", "off")

        MyBase.Render(output)
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        ' Adds the include tag for the script file before rendering. Controls sharing the same
        ' JSObjName share one include.
        Me._RegisterCommonScripts()
        MyBase.OnPreRender(e)
    End Sub

    Protected Sub OnChange(ByVal e As EventArgs)
        RaiseEvent Change(Me, e)
    End Sub
    Private Sub TextBox_Change(ByVal sender As Object, ByVal e As EventArgs)
        ' Runs only when the hidden box caused the post and the request carries IsCallBack. Both
        ' conditions are evaluated, because And does not short-circuit.
        If Page.Request.Params("__EVENTTARGET") = actbpb.UniqueID And CallBackHelper.IsCallBack Then
            actbpb.Text = 0
            Dim Sql As String = "", SqlSelect As String, SqlClause As String, Str() As String
            ' For example, with ResultReturn 10, strDisplay "Name", strKeyField "Id" and strFrom
            ' "Customers", this gives "SELECT DISTINCT TOP 10 Name AS Display, Id AS KeyField FROM
            ' Customers".
            SqlSelect = "SELECT DISTINCT TOP " & ResultReturn & " " & strDisplay & " AS Display, " & strKeyField & " AS KeyField FROM " & strFrom
            SqlClause = ""
            Select Case Match
                Case Matching.Front
                    ' For typed text "ab", the pattern becomes "ab%". Any strWhere is added in
                    ' parentheses with AND.
                    SqlClause = " WHERE " & strDisplay & " LIKE " & SQLQuotes(actb.Text & "%", DBType.DBStringN) & IIf(Len(NZStr(strWhere, "")) = 0, "", " AND (" & strWhere & ")")
                Case Matching.Anywhere
                    SqlClause = " WHERE " & strDisplay & " LIKE " & SQLQuotes("%" & actb.Text & "%", DBType.DBStringN) & IIf(Len(NZStr(strWhere, "")) = 0, "", " AND (" & strWhere & ")")
                Case Matching.AnywhereAnyOrder
                    ' Splitting on single spaces means two adjacent spaces produce an empty word.
                    ' Its "%%" pattern matches any non-null value.
                    Str = Split(actb.Text, " ")
                    For i As Integer = LBound(Str) To UBound(Str)
                        ' For "red car", this builds " AND Name LIKE '%red%' AND Name LIKE
                        ' '%car%'", with quoting left to SQLQuotes.
                        SqlClause = SqlClause & " AND " & strDisplay & " LIKE " & SQLQuotes("%" & Str(i) & "%", DBType.DBStringN)
                    Next
                    ' Mid from position 6 drops the five-character leading " AND ", so the clause
                    ' starts at the first LIKE.
                    SqlClause = " WHERE " & Mid(SqlClause, 6) & IIf(Len(NZStr(strWhere, "")) = 0, "", " AND (" & strWhere & ")")
            End Select
            ' Falls back to ordering by the display column when strOrderBy is empty.
            Sql = SqlSelect & SqlClause & " ORDER BY " & IIf(Len(strOrderBy) > 0, strOrderBy, strDisplay)
            Dim tbl As New DataTable
            ' When there are no matches, the reply is "No Match", the response ends, and the extra
            ' row is not added.
            If ExecSQLDRCustom(Sql, tbl, connStr, 240) > 0 Then
                If Len(AdditionalRowDisplay) > 0 Or Len(AdditionalRowKey) > 0 Then
                    Dim drow As DataRow
                    drow = tbl.NewRow
                    drow.Item("Display") = IIf(Len(AdditionalRowDisplay) > 0, AdditionalRowDisplay, DBNull.Value)
                    drow.Item("KeyField") = IIf(Len(AdditionalRowKey) > 0, AdditionalRowKey, DBNull.Value)
                    ' Position.First inserts the extra row at index 0; Last appends it after the
                    ' query rows.
                    If AdditionalRowPosition = Position.Last Then
                        tbl.Rows.Add(drow)
                    Else
                        tbl.Rows.InsertAt(drow, 0)
                    End If
                    drow = Nothing
                End If

                ' Points the private field names at the query's aliases and binds. OnDataBinding
                ' then writes the reply and ends the response.
                Me.DataTextField = "Display"
                Me.DataValueField = "KeyField"
                Me.DataSource = tbl
                Me.BindData()
            Else
                CallBackHelper.Write("No Match")
            End If

        End If
    End Sub

    Private Sub btn_Click(ByVal sender As Object, ByVal e As EventArgs)
        ' Passes an empty EventArgs to subscribers of Change.
        OnChange(EventArgs.Empty)
    End Sub

    'render back the response text.
    Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
        'repeat the original code in Control.OnDataBinding(e) for late bound 
        MyBase.OnDataBinding(e)

        ' DataSourceHelper turns an IListSource, with DataMember when given, into an enumerable. A
        ' Nothing source skips the loop and sends an empty reply.
        Dim resolvedDataSource As IEnumerable = DataSourceHelper.GetResolvedDataSource(Me.DataSource, Me.DataMember)
        Dim builder As New StringBuilder()
        Dim hasTextField As Boolean
        Dim hasValueField As Boolean

        If (resolvedDataSource IsNot Nothing) Then
            hasTextField = False
            hasValueField = False

            Dim textField As String = Me.DataTextField
            Dim valueField As String = Me.DataValueField
            Dim formatString As String = Me.DataTextFormatString
            If (textField.Length <> 0) Then
                hasTextField = True
            End If
            If (valueField.Length <> 0) Then
                hasValueField = True
            End If
            ' The missing-field check sits inside the loop, so it throws only when there is at
            ' least one item.
            For Each item As Object In resolvedDataSource
                If hasTextField AndAlso hasValueField Then
                    If (textField.Length > 0) Then
                        ' The display value is formatted with DataTextFormatString. The key is
                        ' written as read.
                        builder.AppendFormat(_FormatString, DataBinder.GetPropertyValue(item, textField, formatString), DataBinder.GetPropertyValue(item, valueField))
                    End If
                Else
                    Throw New ArgumentException("Please specify both DataTextField and DataValueField.")
                End If
            Next
        End If

        ' Every line ends with a line feed, so the last one is removed. An empty builder writes an
        ' empty reply.
        If builder.Length > 1 Then ' remove the last "\n"
            builder.Remove(builder.Length - 1, 1)
        End If

        ' return the data directly 
        CallBackHelper.Write(builder.ToString)
    End Sub

    'Give a dummy(empty) process to avoid original normal DataBinding.
    Public Overrides Sub DataBind()
    End Sub

    ''' <summary>
    ''' The IDs set here fix the client IDs the script looks up. The handlers are attached here, so
    ''' they exist before postback data is processed.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        actb.ID = "actb"
        Me.Controls.Add(actb)

        actbpb.ID = "actbpb"
        ' Starts the hidden box at 0, the same value TextBox_Change resets it to.
        actbpb.Text = 0
        actbpb.Style.Add("display", "none")
        AddHandler actbpb.TextChanged, New EventHandler(AddressOf Me.TextBox_Change)
        Me.Controls.Add(actbpb)


        hfld.ID = "hfld"        
        Me.Controls.Add(hfld)

        btn.ID = "postbackbtn"
        ' A postback from choosing an item skips page validators.
        btn.CausesValidation = False
        AddHandler btn.Click, New EventHandler(AddressOf Me.btn_Click)
        Me.Controls.Add(btn)
    End Sub

    Public Overridable Sub BindData()
        Me.OnDataBinding(EventArgs.Empty)
    End Sub

    Private Sub _RegisterCommonScripts()
        ' Keyed by JSObjName, so a second control using the same name adds no second include.
        If Me.Page.ClientScript.IsClientScriptBlockRegistered(Me.JSObjName) Then
            Return
        End If

        Dim script As New StringBuilder
        script.AppendFormat("<script type='text/javascript' src='{0}'></script>", Me.ScriptPath)

        Me.Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), Me.JSObjName, script.ToString)
    End Sub

    Public Overrides Property Width() As Unit
        Get
            ' A stored value of Nothing reads as Unit.Empty. Render skips empty sizes because
            ' their Value is 0.
            Dim o As Object = ViewState("actbWidth")
            If (o Is Nothing) Then
                Return Unit.Empty
            End If
            Return CType(o, Unit)
        End Get
        Set(ByVal Value As Unit)
            ViewState("actbWidth") = Value
        End Set
    End Property

    Public Overrides Property Height() As Unit
        Get
            Dim o As Object = ViewState("actbHeight")
            If (o Is Nothing) Then
                Return Unit.Empty
            End If
            Return CType(o, Unit)
        End Get
        Set(ByVal Value As Unit)
            ViewState("actbHeight") = Value
        End Set
    End Property

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        ' Children are built this early so the hidden box exists when posted data is loaded and
        ' its TextChanged can fire.
        EnsureChildControls()
        ' Stores the default of 10 results only when nothing is in view state yet.
        If Len(ViewState("ResultReturn")) = 0 Then ResultReturn = 10
        If Len(JSObjName) = 0 Then JSObjName = "AutoCompleteTextBox"
        ' connStr set in code is kept in view state, which goes to the browser: have the page encrypt it.
        ' Mono settles that before it restores a postback's state, hence Init.
        Page.RegisterRequiresViewStateEncryption()
        MyBase.OnInit(e)

    End Sub


End Class
