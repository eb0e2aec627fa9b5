' A RadioButtonList that loads its items from a SQL query and offers helpers for reading and
' changing the selection. SQLString, ConnectionString and DataSelectField persist in view state
' across postbacks. Populate reads them, runs the query through iControls, binds the result and
' selects the items whose row is flagged. Failures are reported through ErrorMsg and a False
' return rather than thrown.
Imports System.ComponentModel
Imports System.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls

<ToolboxData("<{0}:iRadioButtonList runat=server></{0}:iRadioButtonList>"), DefaultProperty("Text")>
Public Class iRadioButtonList
    Inherits System.Web.UI.WebControls.RadioButtonList

    ''' <summary>
    ''' Holds the last exception message from Populate; as a plain field it is not kept in view
    ''' state, so it lasts only for the current request.
    ''' </summary>
    Private m_strErrorMsg As String

    <Category("Data"), Bindable(True), DefaultValue("")>
    Public Property SQLString() As String
        Get
            On Error Resume Next
            If Len(ViewState("strSQL")) > 0 Then
                Return CStr(ViewState("strSQL"))
            Else
                Return ""
            End If
        End Get
        Set(value As String)
            ViewState("strSQL") = value
        End Set
    End Property

    <Category("Data"), Bindable(True), DefaultValue("")>
    Public Property ConnectionString() As String
        Get
            On Error Resume Next
            ' When no value is set on the control, the "BizSense" connection string from
            ' configuration is used.
            If Len(ViewState("connStr")) > 0 Then
                Return CType(ViewState("connStr"), String)
            Else
                Return ConfigurationManager.ConnectionStrings("BizSense").ConnectionString
                Return Nothing
            End If
        End Get
        Set(value As String)
            ViewState("connStr") = value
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

    <Category("Data"), Bindable(True), DefaultValue("")>
    Public Property ErrorMsg() As String
        Get
            Return m_strErrorMsg
        End Get
        Set(value As String)
            m_strErrorMsg = value
        End Set
    End Property

    <Category("Data"), Bindable(True), DefaultValue("")>
    Public Property DataSelectField() As String
        Get
            Return ViewState("DSF")
        End Get
        Set(value As String)
            ViewState("DSF") = value
        End Set
    End Property

    Public Function SelectedCount() As Integer
        Dim li As ListItem
        Dim iCount As Integer = 0
        For Each li In Items
            iCount += IIf(li.Selected, 1, 0)
        Next
        Return iCount
    End Function

    Public Function SelectedIndexes(ByVal Delimiter As String) As String
        Dim indexes As String = ""
        For i As Integer = 0 To Items.Count - 1
            If Items(i).Selected Then
                ' Each selected index is prefixed with the delimiter and Mid then drops the first
                ' one: with ", " and items 1 and 3 selected, ", 1, 3" becomes "1, 3"; no selection
                ' gives "".
                indexes &= Delimiter & i
            End If
        Next
        indexes = Mid(indexes, Len(Delimiter) + 1)
        Return indexes
    End Function

    Public Function SelectedIndexes() As Integer()
        ' The array is sized for every item, then shrunk to the count found; with nothing
        ' selected, the ReDim to -1 leaves an empty array.
        Dim indexes(Items.Count - 1) As Integer
        Dim iCount As Integer = 0
        For i As Integer = 0 To Items.Count - 1
            If Items(i).Selected Then
                indexes(iCount) = i
                iCount += 1
            End If
        Next
        ReDim Preserve indexes(iCount - 1)
        Return indexes
    End Function

    Public Function SelectedItems() As ListItemCollection
        Dim li As New ListItemCollection
        For Each item As ListItem In Me.Items
            If item.Selected Then
                li.Add(item)
            End If
        Next
        Return li
    End Function

    Public Function SelectedValues(ByVal Delimiter As String) As String
        Dim values As String = ""
        For Each item As ListItem In Me.Items
            If item.Selected Then
                values &= Delimiter & item.Value
            End If
        Next
        ' This uses the same leading-delimiter trim as the string form of SelectedIndexes, with
        ' item values instead of positions.
        values = Mid(values, Len(Delimiter) + 1)
        Return values
    End Function

    Public Function SelectedValues() As String()
        Dim values() As String = (From item As ListItem In Me.Items Where item.Selected Select item.Value).ToArray()
        Return values
    End Function

    Public Sub SelectAll()
        Dim li As ListItem
        For Each li In Items
            li.Selected = True
        Next
    End Sub

    Public Sub DeselectAll()
        Dim li As ListItem
        For Each li In Items
            li.Selected = False
        Next
    End Sub

    Public Function Populate(Optional ByVal AddRow As Boolean = False, Optional ByVal RowDescription As String = "", Optional ByVal RowKey As String = "") As Boolean
        Dim blRetval As Boolean = True ' assume success
        Try
            Dim dt As New DataTable
            iControls.ExecSQLDRCustom(Me.SQLString, dt, Me.ConnectionString, 240)
            ' Items are cleared before binding, so a repeated call replaces the list rather than
            ' appending to it.
            Me.Items.Clear()
            Me.DataSource = dt
            Me.DataBind()
            If AddRow Then
                ' The optional row is inserted after binding, at index 0, so it sits above the
                ' query results.
                Me.Items.Insert(0, New ListItem(RowDescription, RowKey))
            End If
            If Len(DataSelectField) > 0 Then
                Dim bSelectedVal As Boolean
                For Each r As DataRow In dt.Rows
                    ' NZBool is given False as its fallback; only rows it reports as True select
                    ' an item, which is found by its DataValueField value.
                    bSelectedVal = iControls.NZBool(r(DataSelectField), False)
                    If bSelectedVal Then
                        ' If no item has that value, FindByValue returns Nothing, and the
                        ' resulting exception is caught below, so Populate returns False.
                        Me.Items.FindByValue(r(Me.DataValueField)).Selected = bSelectedVal
                    End If
                Next
            End If
        Catch ex As Exception
            blRetval = False
            ' The message is kept in ErrorMsg for the caller to read after a False return.
            m_strErrorMsg = ex.Message
        End Try
        Return blRetval
    End Function

End Class
