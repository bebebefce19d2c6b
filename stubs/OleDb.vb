' Stand-in for the Jet OLE DB provider, which Mono lacks: the OleDb members that the pages call,
' handed on to Mono.Data.Sqlite, so voting.mdb is an SQLite file here. Built only off Windows.
Namespace System.Data.OleDb

    ''' <summary>
    ''' Unlike the real OleDbConnection, this class is not IDisposable, so it cannot be placed in a
    ''' Using block.
    ''' </summary>
    Public Class OleDbConnection
        Friend ReadOnly Inner As Mono.Data.Sqlite.SqliteConnection

        Public Sub New(ByVal connectionString As String)
            Inner = New Mono.Data.Sqlite.SqliteConnection(connectionString)
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Friend ReadOnly Inner As Mono.Data.Sqlite.SqliteCommand

        Public Sub New(ByVal cmdText As String, ByVal connection As OleDbConnection)
            Inner = New Mono.Data.Sqlite.SqliteCommand(cmdText, connection.Inner)
        End Sub

        Public Property CommandText As String
            Get
                Return Inner.CommandText
            End Get
            Set(ByVal value As String)
                Inner.CommandText = value
            End Set
        End Property

        ''' <summary>
        ''' Gives the SQLite parameter collection, where System.Data.OleDb gives an
        ''' OleDbParameterCollection.
        ''' </summary>
        Public ReadOnly Property Parameters As Mono.Data.Sqlite.SqliteParameterCollection
            Get
                Return Inner.Parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Inner.ExecuteNonQuery()
        End Function

        Public Function ExecuteScalar() As Object
            Return Inner.ExecuteScalar()
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(Inner.ExecuteReader())
        End Function
    End Class

    ''' <summary>
    ''' Offers only IsClosed and Close. The real OleDbDataReader also reads rows and fields.
    ''' </summary>
    Public Class OleDbDataReader
        Private ReadOnly Inner As Mono.Data.Sqlite.SqliteDataReader

        Friend Sub New(ByVal reader As Mono.Data.Sqlite.SqliteDataReader)
            Inner = reader
        End Sub

        Public ReadOnly Property IsClosed As Boolean
            Get
                Return Inner.IsClosed
            End Get
        End Property

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Public Property SelectCommand As OleDbCommand

        Public Sub New(ByVal selectCommandText As String, ByVal selectConnection As OleDbConnection)
            SelectCommand = New OleDbCommand(selectCommandText, selectConnection)
        End Sub

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Return New Mono.Data.Sqlite.SqliteDataAdapter(SelectCommand.Inner).Fill(dataTable)
        End Function
    End Class

End Namespace
