' Extends the ListBox so that it fills itself from a SQL query and reports on its selection. The
' query and connection string are kept in view state, and the page is asked to encrypt that state.
' Populate loads the query's rows into a DataTable and binds it. It can then add a leading row and
' pre-select items whose row has a true value in the DataSelectField column. The Selected* helpers
' read the Selected flag of each item in order, and SelectAll and DeselectAll set that flag.
Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

<DefaultProperty("ConnectionString"), _
        ToolboxData("<{0}:iListBox runat=server></{0}:iListBox>")> _
Public Class iListBox
    Inherits System.Web.UI.WebControls.ListBox
    Dim m_strErrorMsg As String
    Public Sub New()
    End Sub
    <Category("Data"), _
    DefaultValue(""), _
    Bindable(True)> _
    Public Property SQLString() As String
        Get
            On Error Resume Next
            ' With nothing stored, the getter falls off its end and returns Nothing rather than an
            ' empty string.
            Dim s As String = ViewState("strSQL")
            If Len(s) > 0 Then Return s
        End Get
        Set(ByVal Value As String)
            ViewState("strSQL") = Value
        End Set
    End Property
    <Category("Data"), Bindable(True), DefaultValue("")> _
Public Property ConnectionString() As String
        Get
            On Error Resume Next
            ' An empty or unset view state value falls back to the "BizSense" entry in the
            ' configuration, and On Error Resume Next makes a missing entry yield Nothing instead
            ' of throwing.
            Dim s As String = ViewState("connStr")
            If Len(s) > 0 Then
                Return s
            Else
                Return System.Configuration.ConfigurationManager.ConnectionStrings("BizSense").ConnectionString
            End If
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
    <Category("Data"), _
    DefaultValue(""), _
    Bindable(True)> _
    Public Property ErrorMsg() As String
        Get
            Return m_strErrorMsg
        End Get
        Set(ByVal Value As String)
            m_strErrorMsg = Value
        End Set
    End Property
    <Category("Data"), _
    DefaultValue(""), _
    Bindable(True)> _
    Public Property DataSelectField() As String
        Get
            ' Returns Nothing when unset; Len(Nothing) is 0, so Populate then skips the
            ' pre-selection step.
            Return ViewState("DSF")
        End Get
        Set(ByVal Value As String)
            ViewState("DSF") = Value
        End Set
    End Property
    Public Function SelectedCount() As Integer
        Dim count As Integer = 0
        For Each li As ListItem In Items
            count += IIf(li.Selected = True, 1, 0)
        Next
        Return count
    End Function
    Public Function SelectedIndexes(ByVal Delimiter As String) As String
        Dim Str As String = ""
        Dim n As Integer
        For n = 0 To Items.Count - 1
            If Items(n).Selected = True Then
                Str = Str & Delimiter & n
            End If
        Next
        ' The loop puts the delimiter before every index, and Mid drops the first one: with items
        ' 0 and 2 selected and ",", ",0,2" becomes "0,2". With nothing selected, the result is "".
        Str = Mid(Str, Len(Delimiter) + 1)
        Return Str
    End Function
    Public Function SelectedIndexes() As Integer()
        Dim indexes(Items.Count - 1) As Integer
        Dim n As Integer
        Dim count As Integer = 0
        For n = 0 To Items.Count - 1
            If Items(n).Selected = True Then
                indexes(count) = n
                count += 1
            End If
        Next
        ' Trims the array to the selected count; with nothing selected, indexes(-1) yields an
        ' empty array.
        ReDim Preserve indexes(count - 1)
        Return indexes
    End Function
    Public Function SelectedItems() As ListItemCollection
        Dim lic As New ListItemCollection
        For Each li As ListItem In Items
            If li.Selected Then
                ' The collection holds the list's own ListItem objects, so changing one changes
                ' the item in the list.
                lic.Add(li)
            End If
        Next
        Return lic
    End Function
    Public Function SelectedValues(ByVal Delimiter As String) As String
        Dim Str As String = ""
        For Each li As ListItem In Items
            If li.Selected Then
                Str = Str & Delimiter & li.Value
            End If
        Next
        ' Uses the same leading-delimiter trim as SelectedIndexes: values "a" and "b" with ";"
        ' give "a;b".
        Str = Mid(Str, Len(Delimiter) + 1)
        Return Str
    End Function
    Public Function SelectedValues() As String()
        Dim strArr() As String = (From li As ListItem In Items Where li.Selected Select li.Value).ToArray()
        Return strArr
    End Function
    Public Sub SelectAll()
        For Each li As ListItem In Items
            li.Selected = True
        Next
    End Sub
    Public Sub DeselectAll()
        For Each li As ListItem In Items
            li.Selected = False
        Next
    End Sub
    Public Function Populate(Optional ByVal AddRow As Boolean = False, Optional ByVal RowDescription As String = "", Optional ByVal RowKey As String = "") As Boolean
        Dim fFlag As Boolean = True
        Try
            Dim TempTable As New DataTable
            iControls.ExecSQLDRCustom(SQLString, TempTable, ConnectionString, 240)
            Items.Clear()
            Me.DataSource = TempTable
            Me.DataBind()
            ' The extra row is inserted after DataBind, so it sits at index 0 above the bound
            ' rows.
            If AddRow = True Then
                Items.Insert(0, New ListItem(RowDescription, RowKey))
            End If
            If Len(DataSelectField) > 0 Then
                ' Only rows whose DataSelectField value converts to True select anything.
                ' FindByValue returns the first matching item, so a RowKey equal to a data value
                ' selects the inserted row instead. If no item matches, the exception ends
                ' Populate with False.
                For Each TempRow As DataRow In TempTable.Rows
                    Dim TempBool As Boolean = iControls.NZBool(TempRow(DataSelectField), False)
                    If TempBool = True Then
                        Items.FindByValue(CStr(TempRow(DataValueField))).Selected = TempBool
                    End If
                Next
            End If
        Catch ex As Exception
            ' A failure anywhere, including a partial pre-selection, returns False and leaves the
            ' message in ErrorMsg.
            fFlag = False
            m_strErrorMsg = ex.Message
        End Try
        Return fFlag
    End Function
End Class
