' Stand-in for the Jet engine (System.Data.OleDb with Microsoft.Jet.OLEDB.4.0, and JRO), which
' doesn't run here: a library file is an SQLite database, worked through Mono.Data.Sqlite.
' A library's password is kept in the file's own table MSysPassword (one row, column pw);
' a library without that table, or with an empty one, has none and opens with any password.
Imports System.Collections.Generic
Imports System.Data.Common
Imports System.Text
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        LongVarBinary = 205
        VarWChar = 202
    End Enum

    Public Class OleDbException
        Inherits DbException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class OleDbConnection
        Implements IDisposable

        Private ReadOnly _connectionString As String
        Friend Sqlite As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            _connectionString = connectionString
        End Sub

        Public ReadOnly Property ConnectionString As String
            Get
                Return _connectionString
            End Get
        End Property

        ''' <summary>Gives the value of a key of the connection string, or "".</summary>
        Friend Shared Function Setting(ByVal connectionString As String, ByVal key As String) As String
            For Each pair As String In connectionString.Split(";"c)
                Dim at As Integer = pair.IndexOf("="c)
                If at > 0 AndAlso String.Equals(pair.Substring(0, at).Trim(), key, StringComparison.OrdinalIgnoreCase) Then Return pair.Substring(at + 1)
            Next
            Return ""
        End Function

        ''' <summary>Fails, as Jet does, on a missing file or a password other than the library's.</summary>
        Public Sub Open()
            Dim file As String = Setting(_connectionString, "Data Source")
            If Not IO.File.Exists(file) Then Throw New OleDbException("Could not find file '" & file & "'.")
            Sqlite = New SqliteConnection("Data Source=" & file)
            Sqlite.Open()
            Dim stored As String = StoredPassword()
            If stored <> "" AndAlso stored <> Setting(_connectionString, "Jet OLEDB:Database Password") Then
                Close()
                Throw New OleDbException("Not a valid password.")
            End If
        End Sub

        Friend Function StoredPassword() As String
            Using command As New SqliteCommand("SELECT name FROM sqlite_master WHERE name = 'MSysPassword'", Sqlite)
                If command.ExecuteScalar() Is Nothing Then Return ""
            End Using
            Using command As New SqliteCommand("SELECT pw FROM MSysPassword", Sqlite)
                Return If(command.ExecuteScalar(), "").ToString()
            End Using
        End Function

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Dispose()
            Sqlite = Nothing
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class OleDbParameter
        Public Property Value As Object
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of OleDbParameter)

        Public Function AddWithValue(ByVal name As String, ByVal value As Object) As OleDbParameter
            Dim parameter As New OleDbParameter With {.Value = value}
            Add(parameter)
            Return parameter
        End Function

        Public Overloads Function Add(ByVal name As String, ByVal type As OleDbType, ByVal size As Integer) As OleDbParameter
            Return AddWithValue(name, Nothing)
        End Function
    End Class

    ''' <summary>Runs Jet SQL on SQLite: @@IDENTITY is the last row id inserted on the connection,
    ''' and ? and @NAME placeholders are bound by position, in the order of Parameters.</summary>
    Public Class OleDbCommand
        Implements IDisposable

        Private ReadOnly _sql As String
        Private ReadOnly _connection As OleDbConnection
        Public ReadOnly Parameters As New OleDbParameterCollection

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            _sql = sql
            _connection = connection
        End Sub

        Private Function Prepare() As SqliteCommand
            Dim sql As New StringBuilder
            Dim quoted As Boolean = False
            Dim i As Integer = 0
            Dim text As String = _sql.Replace("@@IDENTITY", "last_insert_rowid()")
            While i < text.Length
                Dim c As Char = text(i)
                If c = "'"c Then quoted = Not quoted
                If c = "@"c AndAlso Not quoted Then
                    sql.Append("?"c)
                    i += 1
                    While i < text.Length AndAlso (Char.IsLetterOrDigit(text(i)) OrElse text(i) = "_"c)
                        i += 1
                    End While
                Else
                    sql.Append(c)
                    i += 1
                End If
            End While
            Dim command As New SqliteCommand(sql.ToString(), _connection.Sqlite)
            For Each parameter As OleDbParameter In Parameters
                command.Parameters.Add(New SqliteParameter With {.Value = parameter.Value})
            Next
            Return command
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using command As SqliteCommand = Prepare()
                Return command.ExecuteNonQuery()
            End Using
        End Function

        ''' <summary>Nothing when no row comes back.</summary>
        Public Function ExecuteScalar() As Object
            Using command As SqliteCommand = Prepare()
                Return command.ExecuteScalar()
            End Using
        End Function

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Return New OleDbDataReader(Prepare().ExecuteReader(behavior))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly _reader As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            _reader = reader
        End Sub

        Public Function Read() As Boolean
            Return _reader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return _reader(name)
            End Get
        End Property

        Public Sub Close()
            _reader.Close()
        End Sub
    End Class

End Namespace

Namespace Global.JRO

    ''' <summary>Jet Replication Objects: compacting copies a library to a new file.</summary>
    Public Class JetEngine

        ''' <summary>Opens the source with its password, writes a copy to the target's Data Source
        ''' carrying the target's password, and leaves the source as it was.</summary>
        Public Sub CompactDatabase(ByVal sourceConnection As String, ByVal destConnection As String)
            Dim target As String = System.Data.OleDb.OleDbConnection.Setting(destConnection, "Data Source")
            Using source As New System.Data.OleDb.OleDbConnection(sourceConnection)
                source.Open()
                Using command As New SqliteCommand("VACUUM INTO ?", source.Sqlite)
                    command.Parameters.Add(New SqliteParameter With {.Value = target})
                    command.ExecuteNonQuery()
                End Using
            End Using
            Using copy As New SqliteConnection("Data Source=" & target)
                copy.Open()
                Using command As New SqliteCommand("DROP TABLE IF EXISTS MSysPassword; CREATE TABLE MSysPassword (pw TEXT); INSERT INTO MSysPassword VALUES (?)", copy)
                    command.Parameters.Add(New SqliteParameter With {.Value = System.Data.OleDb.OleDbConnection.Setting(destConnection, "Jet OLEDB:Database Password")})
                    command.ExecuteNonQuery()
                End Using
            End Using
        End Sub

    End Class

End Namespace
