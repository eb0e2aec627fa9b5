Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

<DefaultProperty("ConnectionString"), _
        ToolboxData("<{0}:iDropDownList runat=server></{0}:iDropDownList>")> _
Public Class iDropDownList
    Inherits System.Web.UI.WebControls.DropDownList
    Dim m_strErrorMsg As String
    Public Sub New()
    End Sub
    <Bindable(True), _
    Category("Data"), _
    DefaultValue("")> _
    Public Property SQLString() As String
        Get
            On Error Resume Next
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
            Dim s As String = ViewState("connStr")
            If Len(s) > 0 Then
                Return s
            Else
                ' Without a stored value, the "BizSense" configuration entry is used; if that
                ' lookup fails, On Error Resume Next makes the getter return Nothing.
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
    ''' <summary>
    ''' Returns False on any failure, with the reason left in ErrorMsg.
    ''' </summary>
    Public Function Populate(Optional ByVal AddRow As Boolean = False, Optional ByVal RowDescription As String = "", Optional ByVal RowKey As String = "") As Boolean
        Dim fFlag As Boolean = True
        Dim conn As SqlClient.SqlConnection = Nothing, dtrs As SqlClient.SqlDataReader = Nothing
        Try
            Dim cmd As SqlClient.SqlCommand
            conn = New SqlClient.SqlConnection(ConnectionString)
            cmd = New SqlClient.SqlCommand
            cmd.CommandText = SQLString
            cmd.CommandType = CommandType.Text
            cmd.Connection = conn
            conn.Open()
            dtrs = cmd.ExecuteReader
            Items.Clear()
            Me.DataSource = dtrs
            Me.DataBind()
            If AddRow = True Then
                ' Inserted after DataBind so the placeholder sits at index 0, ahead of every bound
                ' row.
                Items.Insert(0, New ListItem(RowDescription, RowKey))
            End If
        Catch ex As Exception
            fFlag = False
            ' Kept in a plain field, so the message lasts only for the current request.
            m_strErrorMsg = ex.Message
        Finally
            ' The reader is consumed during DataBind, so it is closed only afterwards, and also
            ' when the query or the binding fails, so the pooled connection is given back.
            If dtrs IsNot Nothing Then dtrs.Close()
            If conn IsNot Nothing Then conn.Close()
        End Try
        Return fFlag
    End Function
End Class
