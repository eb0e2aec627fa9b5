' A CheckBoxList that fills itself from a SQL query and adds helpers for reading and setting its
' selection. Populate uses SQLString and ConnectionString, binds the resulting table, can put a
' fixed entry at the top, and checks each item whose DataSelectField column is true. Failures are
' caught and left in ErrorMsg instead of being thrown. The query, connection string and
' select-column name persist in view state across postbacks, while the error message lasts only
' for the current request.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

<ToolboxData("<{0}:iCheckBoxList runat=server></{0}:iCheckBoxList>"), DefaultProperty("Text")> _
Public Class iCheckBoxList
    Inherits CheckBoxList

    Private m_strErrorMsg As String


    <Bindable(True), Category("Data"), DefaultValue("")> _
   Public Property SQLString() As String
        Get
            On Error Resume Next
            ' Returns Nothing when no query has been stored.
            If Len(ViewState("strSQL")) > 0 Then
                Return ViewState("strSQL")
            End If
        End Get
        Set(ByVal Value As String)
            ViewState("strSQL") = Value
        End Set
    End Property

    <Bindable(True), Category("Data"), DefaultValue("")> _
    Public Property ConnectionString() As String
        Get
            On Error Resume Next
            ' A connection string set on the control wins; otherwise the named entry from the
            ' application's configuration is used.
            If Len(ViewState("connStr")) > 0 Then
                Return ViewState("connStr")
            End If
            Return System.Configuration.ConfigurationManager.ConnectionStrings("CydeVio").ConnectionString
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


    <Bindable(True), Category("Data"), DefaultValue("")> _
    Public Property ErrorMsg() As String
        Get
            Return m_strErrorMsg
        End Get
        Set(ByVal Value As String)
            m_strErrorMsg = Value
        End Set
    End Property


    <Bindable(True), Category("Data"), DefaultValue("")> _
Public Property DataSelectField() As String
        Get
            Return ViewState("DSF")
        End Get
        Set(ByVal Value As String)
            ViewState("DSF") = Value
        End Set
    End Property

    Public Function SelectedCount() As Integer
        Dim lstItm As ListItem, intCount As Integer = 0
        For Each lstItm In Items
            intCount += IIf(lstItm.Selected, 1, 0)
        Next
        Return intCount
    End Function
    Public Function SelectedIndexes(ByVal Delimiter As String) As String
        Dim strValue As String = ""
        Dim intItm As Integer
        For intItm = 0 To Items.Count - 1
            If Items(intItm).Selected Then strValue &= Delimiter & intItm
        Next
        ' The loop puts the delimiter before every index, so Mid drops the leading one. With items
        ' 0 and 2 checked and ",", the string ",0,2" becomes "0,2"; with nothing checked the
        ' result is an empty string.
        strValue = Mid(strValue, Len(Delimiter) + 1)
        Return strValue
    End Function
    Public Function SelectedIndexes() As Integer()
        Dim intIndexes(Items.Count - 1) As Integer
        Dim intCount As Integer = 0, intItm As Integer
        For intItm = 0 To Items.Count - 1
            If Items(intItm).Selected Then
                intIndexes(intCount) = intItm
                intCount += 1
            End If
        Next
        ' The array starts with one slot per item and is cut down to the number found; with
        ' nothing checked the upper bound is -1, which gives an empty array.
        ReDim Preserve intIndexes(intCount - 1)
        Return intIndexes
    End Function
    Public Function SelectedItems() As ListItemCollection
        Dim lstRet As New ListItemCollection
        Dim lstItm As ListItem
        For Each lstItm In Items

            If lstItm.Selected = True Then
                lstRet.Add(lstItm)
            End If
        Next
        Return lstRet
    End Function
    Public Function SelectedValues(ByVal Delimiter As String) As String
        Dim strValue As String = ""
        Dim lstItm As ListItem
        For Each lstItm In Items
            If lstItm.Selected = True Then strValue &= Delimiter & lstItm.Value
        Next
        strValue = Mid(strValue, Len(Delimiter) + 1)
        Return strValue
    End Function
    Public Function SelectedValues() As String()
        Dim strValue As String()
        strValue = (From lstItm As ListItem In Items Where lstItm.Selected Select lstItm.Value).ToArray()
        Return strValue
    End Function
    Public Sub SelectAll()
        Dim lstItm As ListItem
        For Each lstItm In Items
            lstItm.Selected = True
        Next
    End Sub
    Public Sub DeselectAll()
        Dim lstItm As ListItem
        For Each lstItm In Items
            lstItm.Selected = False
        Next
    End Sub

    Public Function Populate(Optional ByVal AddRow As Boolean = False, Optional ByVal RowDescription As String = "", Optional ByVal RowKey As String = "") As Boolean
        Populate = True
        Try
            Dim dt As New DataTable, sel As Boolean
            Dim r As DataRow
            ExecSQLDRCustom(SQLString, dt, ConnectionString, 240)
            Items.Clear()
            DataSource = dt
            DataBind()
            ' The extra entry is inserted after DataBind so binding does not clear it; it sits at
            ' index 0 and moves every bound item down by one.
            If AddRow Then Items.Insert(0, New ListItem(RowDescription, RowKey))
            If Len(DataSelectField) > 0 Then
                For Each r In dt.Rows
                    sel = NZBool(r.Item(DataSelectField), False)
                    ' Rows are matched to items by their DataValueField value, not by position, so
                    ' the inserted top entry does not throw the match off. For example, a row with
                    ' value 7 and a true select column checks the item whose value is "7".
                    If sel Then Items.FindByValue(r.Item(DataValueField)).Selected = sel
                Next
            End If
        Catch ex As Exception
            ' Any failure ends here, for example a bad query or a missing column. The method then
            ' returns False and keeps the exception message for ErrorMsg.
            Populate = False
            m_strErrorMsg = ex.Message
        End Try
    End Function

End Class
