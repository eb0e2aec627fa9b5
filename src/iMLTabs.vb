' Renders data-bound, multi-row tab navigation as a server control. DataBind turns each DataTable
' row into a HyperLink inside a table cell. It groups the cells into one HtmlTable per tab row
' inside a Panel, then renders that Panel to HTML stored in a child Literal. The selected link's
' ID goes into a hidden field. OnInit loads the selected key from the «PnTabKey» query-string
' value and fills default class names, target and row width, and DataBind reads both. OnPreRender
' registers the client script include, and Render re-marks the selection and registers a startup
' script that builds the client-side MultiLevelTab object.
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
<ToolboxData("<{0}:iMLTabs runat=server></{0}:iMLTabs>"), _
 DefaultProperty("KeyField")> _
Public Class iMLTabs
    Inherits WebControl
    Implements INamingContainer

#Region " Data Properties "
    ''' <summary>
    ''' Disabled links get Enabled = False and a click handler ending in return false. Selected
    ''' links get SelectedPnTabLinkCss and have their ID stored in the hidden field.
    ''' </summary>
    Private Enum TabState
        Disabled = -1
        Normal
        Selected
    End Enum

    ''' <summary>
    ''' Each field property holds a column name of the DataTable passed to DataBind and is kept in
    ''' ViewState. An unset name reads as Nothing, which Len treats as empty.
    ''' </summary>
    <Category("DataMembers")> _
    Public Property CaptionField() As String
        Get
            Return ViewState("Captionfld")
        End Get
        Set(Value As String)
            ViewState("Captionfld") = Value
        End Set
    End Property
    <Category("DataMembers")> _
    Public Property KeyField() As String
        Get
            Return ViewState("Keyfld")
        End Get
        Set(Value As String)
            ViewState("Keyfld") = Value
        End Set
    End Property
    <Category("DataMembers")> _
    Public Property URLField() As String
        Get
            Return ViewState("URLfld")
        End Get
        Set(Value As String)
            ViewState("URLfld") = Value
        End Set
    End Property
    <Category("DataMembers")> _
    Public Property DisabledField() As String
        Get
            Return ViewState("Disabledfld")
        End Get
        Set(Value As String)
            ViewState("Disabledfld") = Value
        End Set
    End Property
    <Category("DataMembers")> _
    Public Property ItemCssField() As String
        Get
            Return ViewState("ItemCssfld")
        End Get
        Set(Value As String)
            ViewState("ItemCssfld") = Value
        End Set
    End Property
    <Category("DataMembers")> _
    Public Property JScriptField() As String
        Get
            Return ViewState("JSfld")
        End Get
        Set(Value As String)
            ViewState("JSfld") = Value
        End Set
    End Property
#End Region
#Region " Behavioural Properties "
    ''' <summary>
    ''' Reads as 0 when unset, and OnInit replaces 0 with 6. DataBind divides the row count by it to
    ''' get the number of tab rows.
    ''' </summary>
    <Category("Behaviour")> _
    Public Property MaxTabsPerRow() As Integer
        Get
            Return ViewState("MaxTabsPerRow")
        End Get
        Set(Value As Integer)
            ViewState("MaxTabsPerRow") = Value
        End Set
    End Property
    <Category("Behaviour")> _
    Public Property AdditionalQueryString() As String
        Get
            Return ViewState("AdditionalQuery")
        End Get
        Set(Value As String)
            ' Strips one leading '?' or '&' because DataBind writes '?' before this value and '&'
            ' after it. For example, '?a=1' is stored as 'a=1'.
            Dim Tst As String = Left(Value, 1)
            If Tst = "?" OrElse Tst = "&" Then
                ViewState("AdditionalQuery") = Mid(Value, 2)
            Else
                ViewState("AdditionalQuery") = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Runs on click only when the link's class is exactly PnTabLinkCss, so a link with an
    ''' ItemCssField class appended does not run it.
    ''' </summary>
    <Category("Behaviour")> _
    Public Property AdditionalJScript() As String
        Get
            Return ViewState("AdditionalJScript")
        End Get
        Set(Value As String)
            ViewState("AdditionalJScript") = Value
        End Set
    End Property
    ''' <summary>
    ''' OnInit refills this from the query string on every request. DataBind uses it when no
    ''' SelectKey argument is given.
    ''' </summary>
    <Category("Behaviour")> _
    Public ReadOnly Property SelectedKey() As String
        Get
            Return ViewState("SelectedKey")
        End Get
    End Property
    ''' <summary>
    ''' Used both as each link's target and as the window name the startup script opens the selected
    ''' link in.
    ''' </summary>
    <Category("Behaviour")> _
    Public Property Target() As String
        Get
            Return ViewState("target")
        End Get
        Set(Value As String)
            ViewState("target") = Value
        End Set
    End Property
#End Region
#Region " Appearance Properties "
    ''' <summary>
    ''' OnInit fills empty appearance properties with defaults, except DisabledPnTabLinkCss. Render
    ''' matches these class names as plain text in the rendered HTML.
    ''' </summary>
    <Category("Appearance")> _
    Public Property PnTabCss() As String
        Get
            Return ViewState("PnTabCss")
        End Get
        Set(Value As String)
            ViewState("PnTabCss") = Value
        End Set
    End Property
    <Category("Appearance")> _
    Public Property PnTabLastRowCss() As String
        Get
            Return ViewState("PnTabLastRowCss")
        End Get
        Set(Value As String)
            ViewState("PnTabLastRowCss") = Value
        End Set
    End Property
    <Category("Appearance")> _
    Public Property PnTabLinkCss() As String
        Get
            Return ViewState("PnTabLinkCss")
        End Get
        Set(Value As String)
            ViewState("PnTabLinkCss") = Value
        End Set
    End Property
    <Category("Appearance")> _
    Public Property SelectedPnTabLinkCss() As String
        Get
            Return ViewState("SelectedPnTabLinkCss")
        End Get
        Set(Value As String)
            ViewState("SelectedPnTabLinkCss") = Value
        End Set
    End Property
    <Category("Appearance")> _
    Public Property DisabledPnTabLinkCss() As String
        Get
            Return ViewState("DisabledPnTabLinkCss")
        End Get
        Set(Value As String)
            ViewState("DisabledPnTabLinkCss") = Value
        End Set
    End Property
#End Region
#Region " Constructed Properties "
    ''' <summary>
    ''' Client-side names come from UniqueID with ':' replaced by '_', so they work as script
    ''' identifiers and element IDs. For example, 'ctl00:Tabs1' gives 'ctl00_Tabs1_Js'. JsID names
    ''' the global client object, OnloadId its init function, and HijackId the saved earlier onload
    ''' handler.
    ''' </summary>
    Public ReadOnly Property JsID() As String
        Get
            Return UniqueID.Replace(":", "_") & "_Js"
        End Get
    End Property
    Public ReadOnly Property DivID() As String
        Get
            Return UniqueID.Replace(":", "_") & "_Div"
        End Get
    End Property
    ''' <summary>
    ''' Each table gets this prefix plus its index in the panel, e.g. '_Tbl0', '_Tbl1'.
    ''' </summary>
    <ComponentModel.Description("Common starting id for all the tables that are rendered in the div")> Public ReadOnly Property TblID() As String
        Get
            Return UniqueID.Replace(":", "_") & "_Tbl"
        End Get
    End Property
    ''' <summary>
    ''' Each link's ID is this prefix plus its DataTable row index.
    ''' </summary>
    <ComponentModel.Description("Common starting id for all the TabLinks")> Public ReadOnly Property LnkID() As String
        Get
            Return UniqueID.Replace(":", "_") & "_Lnk"
        End Get
    End Property
    Private ReadOnly Property HijackId() As String
        Get
            Return UniqueID.Replace(":", "_") & "_HJ"
        End Get
    End Property
    Private ReadOnly Property OnloadId() As String
        Get
            Return UniqueID.Replace(":", "_") & "_OL"
        End Get
    End Property
    ''' <summary>
    ''' JSTab is inserted as raw script, e.g. 'this', into a call on the object that the startup
    ''' script creates.
    ''' </summary>
    Public ReadOnly Property SetSelectedTabScript(ByVal JSTab As String) As String
        Get
            Return JsID & ".SetSelectedTab(" & JSTab & ");"
        End Get
    End Property
#End Region
#Region " Constants "
    ''' <summary>
    ''' appSettings key read by ScriptPath when no path has been set explicitly.
    ''' </summary>
    Private Shared ReadOnly _WCScriptPath As String = "iMLTabs.ScriptPath"
    Private _scriptPath As String = Nothing
#End Region
#Region " Variables / Controls "
    ''' <summary>
    ''' Holds the tab HTML produced by DataBind. Render emits nothing while it is empty.
    ''' </summary>
    Private litRenderer As New Literal
    ''' <summary>
    ''' Holds the ID of the selected link. Render and the startup script use its value to find that
    ''' link.
    ''' </summary>
    Private hfld As New HtmlControls.HtmlInputHidden
#End Region

#Region " New Properties "
    ''' <summary>
    ''' Always reads as empty, and assigned values are discarded.
    ''' </summary>
    Public Property Text As String
        Get
            Return ""
        End Get
        Set(value As String)

        End Set
    End Property

    Public Property ScriptPath() As String
        Get
            ' Tries an explicit path first, then the appSettings entry, then
            ' '~/Scripts/iMLTabs.js'. A failing lookup or resolve moves on to the next option, and
            ' Nothing is returned only if the last one fails too.
            If _scriptPath IsNot Nothing Then Return ResolveUrl(_scriptPath)

            Try
                Return ResolveUrl(System.Configuration.ConfigurationManager.AppSettings(_WCScriptPath))
            Catch
                Try
                    Return ResolveUrl("~/Scripts/iMLTabs.js")
                Catch
                    Return Nothing
                End Try
            End Try
        End Get
        Set(Value As String)
            _scriptPath = Value
        End Set
    End Property

    ''' <summary>
    ''' Populates the control with data from a DataTable
    ''' </summary>
    ''' <param name="DataSource">DataTable to use as DataSource</param>
    ''' <param name="SelectKey">(Optional) Overrides the selected Key value.</param>
    ''' <remarks>
    ''' The values of CaptionField, KeyField and URLField must be set before calling the DataBind method.
    ''' It is optional to provide values for DisabledField, ItemCssField and JScriptField. 
    ''' The default selection for the control is either the first row (unless disabled) or 
    ''' the item pointed to by the Querystring key found via the KeyField property.
    ''' The SelectKey value can be set to override both of these values or set in the markup 
    ''' so that the last row of the control can be highlighted.
    ''' </remarks>
    Public Sub DataBind(ByVal DataSource As DataTable, Optional ByVal SelectKey As String = Nothing)
        ' Child controls must exist before litRenderer.Text and hfld.Value are written below.
        EnsureChildControls()
        If Len(CaptionField) = 0 Or Len(KeyField) = 0 Or Len(URLField) = 0 Then Throw New Exception("CaptionField, KeyField and URLField are all required to perform databind.")

        Dim Rc, Tb, MinTabs, Remainder As Integer, TabCls As String, State As TabState
        Dim tWr As HtmlTextWriter, tStr As System.IO.StringWriter, Tabs As WebControls.Panel, JSFnc As String, TabRows As Integer

        ' Each missing column name is appended in double quotes, and optional fields are checked
        ' only when they are set. Any missing column aborts before a tab is built.
        Dim BadField As String = ""
        If Not DataSource.Columns.Contains(CaptionField) Then BadField &= """" & CaptionField & """"
        If Not DataSource.Columns.Contains(KeyField) Then BadField &= """" & KeyField & """"
        If Not DataSource.Columns.Contains(URLField) Then BadField &= """" & URLField & """"
        If Len(DisabledField) > 0 Then If Not DataSource.Columns.Contains(DisabledField) Then BadField &= """" & DisabledField & """"
        If Len(ItemCssField) > 0 Then If Not DataSource.Columns.Contains(ItemCssField) Then BadField &= """" & ItemCssField & """"
        If Len(JScriptField) > 0 Then If Not DataSource.Columns.Contains(JScriptField) Then BadField &= """" & JScriptField & """"

        If Len(BadField) > 0 Then Throw New Exception("The following field(s) are not found in the DataSource: " & Join(BadField.Split(""""c), """, """))

        Tabs = New WebControls.Panel : Rc = DataSource.Rows.Count
        tStr = New System.IO.StringWriter : tWr = New HtmlTextWriter(tStr)
        JSFnc = "" : Tabs.ID = DivID

        ' Selection order is the SelectKey argument, then the query-string key, then the first row
        ' whose DisabledField equals 0, then the first row. If every row is disabled, the
        ' exception below is thrown outside the Try and reaches the caller.
        If Len(SelectKey) = 0 Then
            If Len(SelectedKey) > 0 Then
                SelectKey = SelectedKey
            ElseIf Len(DisabledField) > 0 Then
                Dim enbRows() As DataRow : enbRows = DataSource.Select(DisabledField & " = 0")
                If enbRows.Length > 0 Then
                    SelectKey = NZStr(enbRows(0).Item(KeyField), "")
                Else
                    Throw New Exception("All the tabs are disabled. Please ensure at lease 1 tab is not disabled")
                End If
            ElseIf DataSource.Rows.Count > 0 Then
                SelectKey = NZStr(DataSource.Rows(0).Item(KeyField), "")
            End If
        End If

        ' From here on, exceptions are caught and only logged, leaving litRenderer unchanged.
        Try
            ' Example: 14 rows with MaxTabsPerRow 6 give TabRows = Ceiling(14/6) = 3, MinTabs = 4
            ' and Remainder = 2. An empty DataTable gives TabRows 0, so the integer division below
            ' throws and is logged.
            TabRows = CInt(Math.Ceiling(Rc / MaxTabsPerRow))

            MinTabs = Rc \ TabRows
            Remainder = Rc Mod TabRows

            For Tb = 0 To DataSource.Rows.Count - 1
                ' The width is raised once, at a multiple of MinTabs where the remaining tab rows
                ' equal Remainder. With 14 rows, at Tb = 4 we get 3 - 4/4 = 2, so MinTabs becomes
                ' 5. The first table has only 4 cells, so tab 4 joins it, giving tables of 5, 5
                ' and 4 cells.
                If Remainder > 0 And (Tb Mod MinTabs = 0) AndAlso ((TabRows - (Tb / MinTabs)) = Remainder) Then
                    MinTabs += 1 : Remainder = 0
                End If
                With DataSource.Rows(Tb)
                    If Len(DisabledField) > 0 Then
                        ' A disabled row whose key equals SelectKey throws. Because this is inside
                        ' the Try, the error is only logged and no tabs are rendered.
                        If NZBool(.Item(DisabledField), False) Then
                            If NZStr(.Item(KeyField), "") = SelectKey Then
                                Throw New Exception("Tab cannot be both disabled and selected")
                            Else
                                State = TabState.Disabled : TabCls = DisabledPnTabLinkCss
                            End If
                        ElseIf NZStr(.Item(KeyField), "") = SelectKey Then
                            State = TabState.Selected : TabCls = SelectedPnTabLinkCss
                        Else
                            State = TabState.Normal : TabCls = PnTabLinkCss
                        End If
                    Else
                        If NZStr(.Item(KeyField), "") = SelectKey Then
                            State = TabState.Selected : TabCls = SelectedPnTabLinkCss
                        Else
                            State = TabState.Normal : TabCls = PnTabLinkCss
                        End If
                    End If
                    If Len(ItemCssField) > 0 Then
                        TabCls &= " " & NZStr(.Item(ItemCssField), "")
                    End If
                    ' JSFnc is reassigned for every row when JScriptField is set, and otherwise
                    ' stays empty.
                    If Len(JScriptField) > 0 Then
                        JSFnc = NZStr(.Item(JScriptField), "")
                    End If
                    ' The row's «PnTabKey» pair is what OnInit reads back on the next request.
                    ' FixURL rebuilds the combined URL.
                    AddLinkToMultiPanel(Tabs, .Item(URLField), "?" & AdditionalQueryString & "&«PnTabKey»=" & .Item(KeyField), LnkID & Tb, .Item(CaptionField), Target, TabCls, State, JSFnc, MinTabs)
                End With
            Next
            ' The panel is never added to the control tree. It is rendered to a string that Render
            ' emits through litRenderer.
            Tabs.RenderControl(tWr)
            litRenderer.Text = tStr.ToString
        Catch ex As Exception
            Log("RowCount: " & TabRows & vbNewLine & "MinTab: " & MinTabs & vbNewLine & "Remainder: " & Remainder & vbNewLine & "Index: " & Tb & vbNewLine & ex.Message)
        Finally
            tWr = Nothing
            tStr = Nothing
            Tabs = Nothing
        End Try
    End Sub
#End Region

#Region " Overrides "
    ''' <summary>
    ''' Registers the include that must define MultiLevelTab before the startup script from Render
    ''' instantiates it.
    ''' </summary>
    Protected Overrides Sub OnPreRender(e As EventArgs)
        _RegisterCommonScripts()
        MyBase.OnPreRender(e)
    End Sub
    Private Sub _RegisterCommonScripts()
        If Not Me.Page.ClientScript.IsClientScriptBlockRegistered("AutoCompleteTextBox") Then
            Dim js As New System.Text.StringBuilder
            ' Registration is keyed by this type and 'MultiLevelTabs'. ClientScriptManager ignores
            ' a repeated type and key, so several instances emit only one include.
            js.AppendFormat("<script type='text/javascript' src='{0}'></script>", ScriptPath)
            Me.Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "MultiLevelTabs", js.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Finds the first table holding a link whose class contains SelectedPnTabLinkCss, ignoring
    ''' case. It gives that table PnTabLastRowCss and moves it to the end of the panel. Setting
    ''' PnlCtlr to the count together with Exit For ends both loops. If no link matches, TheRow
    ''' stays -1.
    ''' </summary>
    Private Sub BeautifyMultiTabs(ByRef tabPanel As WebControls.Panel)
        Dim PnlCtlr, TheRow As Integer : TheRow = -1
        For PnlCtlr = 0 To tabPanel.Controls.Count - 1
            For Each cell As HtmlControls.HtmlTableCell In tabPanel.Controls(PnlCtlr).Controls(0).Controls
                If InStr(CType(cell.Controls(0), WebControls.HyperLink).CssClass, SelectedPnTabLinkCss, CompareMethod.Text) > 0 Then
                    TheRow = PnlCtlr : PnlCtlr = tabPanel.Controls.Count
                    Exit For
                End If
            Next
        Next
        Dim mRow As HtmlControls.HtmlTable = tabPanel.Controls(TheRow)
        mRow.Attributes("class") = PnTabLastRowCss
        tabPanel.Controls.RemoveAt(TheRow)
        tabPanel.Controls.Add(mRow)
    End Sub
    Protected Overrides Sub OnInit(e As EventArgs)
        ' Outside a request context, SelectedKey is left as it is.
        If HttpContext.Current IsNot Nothing Then ViewState("SelectedKey") = HttpContext.Current.Request.QueryString("«PnTabKey»")

        ' Only empty values are filled, so values set in markup are kept.
        If Len(SelectedPnTabLinkCss) = 0 Then SelectedPnTabLinkCss = "SelectedMTablink"
        If Len(PnTabLinkCss) = 0 Then PnTabLinkCss = "MTablink"
        If Len(PnTabCss) = 0 Then PnTabCss = "pnMTabs"
        If Len(PnTabLastRowCss) = 0 Then PnTabLastRowCss = "pnLastMTabs"
        If Len(Target) = 0 Then Target = "_self"
        If MaxTabsPerRow = 0 Then MaxTabsPerRow = 6

        MyBase.OnInit(e)
    End Sub
    Protected Overrides Sub Render(output As HtmlTextWriter)
        EnsureChildControls()
        If Len(litRenderer.Text) = 0 Then
            Exit Sub
        End If

        ' Re-marks the selection from the hidden field's current value, which can change on
        ' postback. Every selected class is turned back into the normal class. Then the first
        ' PnTabLinkCss found after that link's ID is swapped for SelectedPnTabLinkCss. InStr
        ' positions are 1-based, hence lnkPos - 1.
        If Len(hfld.Value) > 0 AndAlso InStr(litRenderer.Text, hfld.Value) > 0 Then '' Test for Selected TAB
            litRenderer.Text = Replace(litRenderer.Text, SelectedPnTabLinkCss, PnTabLinkCss)
            Dim lnkPos As Integer
            lnkPos = InStr(InStr(litRenderer.Text, hfld.Value), litRenderer.Text, PnTabLinkCss)
            litRenderer.Text = Left(litRenderer.Text, lnkPos - 1) & SelectedPnTabLinkCss & Mid(litRenderer.Text, lnkPos + Len(PnTabLinkCss))
        End If

        ' On load, the script creates the client object from the element IDs and class names and
        ' calls ResetTabRow. It then opens the link named by the hidden field in Target when that
        ' link's href differs from the current location. An existing window.onload is saved in the
        ' HijackId variable and called first.
        Dim newScript As String = "<script>" & vbCrLf & _
            "var " & JsID & ";" & vbCrLf & _
            "function " & OnloadId & "() {" & vbCrLf & _
            JsID & " = new MultiLevelTab('" & DivID & "','" & hfld.ClientID & "','" & TblID & "','" & PnTabCss & "','" & PnTabLastRowCss & "','" & PnTabLinkCss & "','" & SelectedPnTabLinkCss & "');" & vbCrLf & _
            JsID & ".ResetTabRow();" & vbCrLf & _
            "var lnk = document.getElementById('" & HttpUtility.JavaScriptStringEncode(hfld.Value) & "');" & vbCrLf & _
            "if (lnk && lnk.href != location.href) window.open(lnk.href,'" & Target & "');" & vbCrLf & _
            "}" & vbCrLf & _
            "if (window.onload) {" & vbCrLf & _
            "var " & HijackId & " = window.onload;" & vbCrLf & _
            "window.onload = function() {" & vbCrLf & _
            HijackId & "();" & vbCrLf & _
            OnloadId & "();}" & vbCrLf & _
            "} else { window.onload = " & OnloadId & "; }" & vbCrLf & _
            "</script>"
        ' Keyed by UniqueID, so each instance registers its own startup script once.
        Page.ClientScript.RegisterStartupScript(Me.GetType(), Me.UniqueID, newScript)
        MyBase.Render(output)
    End Sub
    Protected Overrides Sub CreateChildControls()
        litRenderer.ID = "display" : Controls.Add(litRenderer)
        hfld.ID = "hfld" : Controls.Add(hfld)
    End Sub
#End Region
    ''' <summary>
    ''' Every '?' becomes '&amp;', the text up to and including the first '&amp;' is resolved as the
    ''' path, and each non-empty pair after it is URL-encoded and re-appended with '&amp;'. The
    ''' path's trailing '&amp;' plus the first pair's '&amp;' form '&amp;&amp;', which becomes '?'.
    ''' Example: 'p.aspx?a=1?&amp;k=5' becomes 'p.aspx&amp;a=1&amp;&amp;k=5', then
    ''' 'p.aspx&amp;&amp;a=1&amp;k=5', then 'p.aspx?a=1&amp;k=5'.
    ''' </summary>
    Private Function FixURL(ByVal URL As String) As String
        Dim QMark As Integer
        Dim Query As String
        URL = Replace(URL, "?", "&")
        QMark = InStr(URL, "&")
        Query = Mid(URL, QMark + 1)
        Dim Pairs() As String = Query.Split("&"c)

        Dim Pair As String, NameValue() As String
        URL = ResolveUrl(Left(URL, QMark))
        For Each Pair In Pairs
            If Len(Pair) = 0 Then Continue For
            ' The limit of 2 keeps any '=' inside the value. A pair without '=' is appended as an
            ' encoded name only.
            NameValue = Split(Pair, "=", 2)
            If NameValue.Length = 2 Then
                URL &= "&" & Web.HttpContext.Current.Server.UrlEncode(NameValue(0)) & "=" & Web.HttpContext.Current.Server.UrlEncode(NameValue(1))
            Else
                URL &= "&" & Web.HttpContext.Current.Server.UrlEncode(NameValue(0))
            End If

        Next
        URL = Replace(URL, "&&", "?")
        Return URL
    End Function
    ''' <summary>
    ''' tabPanel holds one HtmlTable per tab row, each with a single HtmlTableRow at Controls(0),
    ''' and BeautifyMultiTabs relies on that shape.
    ''' </summary>
    Private Sub AddLinkToMultiPanel(ByRef tabPanel As WebControls.Panel, ByVal PageName As String, ByVal strQueryString As String, ByVal tabLinkID As String, _
                               ByVal lnkText As String, ByVal lnkTarget As String, ByVal lnkCss As String, ByVal lnkState As TabState, ByVal lnkJScript As String, ByVal tabsPerRow As Integer)
        ' Wrap the link in a table cell
        Dim cellAdded As Boolean = False, mCell As New HtmlControls.HtmlTableCell, lnk As New WebControls.HyperLink
        With lnk
            .ID = tabLinkID : .CssClass = lnkCss : .Text = lnkText : .Target = lnkTarget
            If lnkState = TabState.Disabled Then .Enabled = False
            .NavigateUrl = FixURL(PageName & strQueryString)
        End With
        mCell.Controls.Add(lnk)
        If tabPanel.Controls.Count > 0 Then
            ' A cell is added to the last table until that table reaches tabsPerRow cells. After that,
            ' a new table is started.
            If tabPanel.Controls(tabPanel.Controls.Count - 1).Controls(0).Controls.Count < tabsPerRow Then
                tabPanel.Controls(tabPanel.Controls.Count - 1).Controls(0).Controls.Add(mCell) : cellAdded = True
            End If
        End If
        If Not cellAdded Then
            '' Wrap each row in it's own table
            Dim row As New HtmlControls.HtmlTable()
            row.CellSpacing = 0 : row.CellPadding = 0 : row.Border = 0
            row.Attributes.Add("class", PnTabCss) : row.Controls.Add(New HtmlControls.HtmlTableRow)
            row.Controls(0).Controls.Add(mCell)
            ' The index is counted before the table is added, so the first table gets TblID & 0.
            row.ID = TblID & tabPanel.Controls.Count : tabPanel.Controls.Add(row)
        End If
        ' onClick is built in order: the row's own script, then either the disabled suffix or the
        ' selection call. Appending to an unset attribute starts from an empty string.
        If Len(lnkJScript) > 0 Then
            lnk.Attributes.Add("onClick", lnkJScript & ";")
        End If
        If lnkState = TabState.Disabled Then
            lnk.Attributes("onClick") &= ";return false;"
        Else
            ' Enabled tabs return the result of the client SetSelectedTab, which decides whether
            ' the browser follows the link.
            lnk.Attributes("onClick") &= "if (this.className == '" & PnTabLinkCss & "') {" & AdditionalJScript & "}return " & JsID & ".SetSelectedTab(this);"
            If lnkState = TabState.Selected Then
                hfld.Value = tabLinkID
            End If
        End If
    End Sub
End Class
