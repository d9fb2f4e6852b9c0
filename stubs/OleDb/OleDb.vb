' Stand-in for the Jet OLE DB provider (System.Data.OleDb), which Mono lacks. It hands the work to
' SQLite through Mono.Data.Sqlite, so progdb.mdb is an SQLite file and the given SQL runs as it is.
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Inner As SqliteConnection

        ''' <summary>Only the Data Source of the Jet connection string is used.</summary>
        Public Sub New(ByVal connectionString As String)
            Dim file As String = Regex.Match(connectionString, "Data Source=([^;]*)", RegexOptions.IgnoreCase).Groups(1).Value
            ' Jet lets one connection write while another still reads; SQLite does so in WAL mode.
            Inner = New SqliteConnection("Data Source=" & file & ";Version=3;Default Timeout=30;Journal Mode=WAL")
        End Sub

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly inner As SqliteCommand
        Public ReadOnly Parameters As New OleDbParameterCollection

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            inner = New SqliteCommand(cmdText, connection.Inner)
        End Sub

        ''' <summary>Runs any statement; the parameters fill the ? marks in the order they were added.</summary>
        Public Function ExecuteReader() As OleDbDataReader
            inner.Parameters.Clear()
            For Each value As Object In Parameters.Values
                inner.Parameters.Add(New SqliteParameter With {.Value = value})
            Next
            Return New OleDbDataReader(inner.ExecuteReader())
        End Function
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        ''' <summary>Jet binds by position, so the name is not used.</summary>
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub
    End Class

    Public Class OleDbDataReader
        Private ReadOnly inner As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            inner = reader
        End Sub

        Public ReadOnly Property HasRows() As Boolean
            Get
                Return inner.HasRows
            End Get
        End Property

        Public Function Read() As Boolean
            Return inner.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return inner(name)
            End Get
        End Property

        Public Sub Close()
            inner.Close()
        End Sub
    End Class

End Namespace
