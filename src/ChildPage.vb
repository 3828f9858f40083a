' A tab page that carries a collection of items, a caption, a database path and an OleDb
' connection to that database. OpenConnection builds the connection string from AppSettings and
' the path, so DatabasePath must be set before it is called. Connection returns Nothing until
' OpenConnection has run.
Imports System.Runtime.InteropServices
Imports System.Data.OleDb

<ClassInterface(ClassInterfaceType.None), _
ProgId("CodeLibWeb.ChildPage"), _
Guid("96DC6796-A14E-4984-830B-5A2E29AC5EB2")> _
Partial Public Class ChildPage
    Inherits TabPage

    Private _items As New Collection

    Private _databasePath As String
    Private _connection As OleDbConnection

    Public Sub New()
    End Sub

    Public Property Items() As Collection
        Get
            Return _items
        End Get
        Set(ByVal Value As Collection)
            _items = Value
        End Set
    End Property

    Public Sub OpenConnection()
        ' The connection string is plain concatenation: the AppSettings prefix, then DatabasePath,
        ' then the password entry stored for AppSettings.CurrentDatabaseName. Each call replaces
        ' _connection with a new object.
        _connection = New OleDbConnection(AppSettings.ConnectionString & DatabasePath & AppSettings.DatabasePasswords(AppSettings.CurrentDatabaseName).ToString)
        _connection.Open()
    End Sub

    Public ReadOnly Property Connection() As OleDbConnection
        Get
            Return _connection
        End Get
    End Property

    Public Sub CloseConnection()
        ' Does nothing before OpenConnection. The connection is closed but kept in the field, so
        ' Connection still returns it.
        If Not _connection Is Nothing Then
            _connection.Close()
        End If
    End Sub

    Public Property DatabasePath() As String
        Get
            Return _databasePath
        End Get
        Set(ByVal Value As String)
            _databasePath = Value
        End Set
    End Property

    Public Property Caption() As String
        Get
            Return _caption
        End Get
        Set(ByVal Value As String)
            _caption = Value
        End Set
    End Property

    Private _caption As String
End Class
