' Stand-in for System.Data.OleDb (the Jet database files), whose Mono build throws
' NotImplementedException. A database file is an SQLite file at the path the code names, read and
' written with Mono.Data.Sqlite; EcDataObj opens, runs and closes them.

Namespace System.Data.OleDb

    ''' <summary>
    ''' Holds the SQLite connection that EcDataObj.EcDatabase opens.
    ''' </summary>
    Public Class OleDbConnection
        Friend mconSqlite As SqliteConnection
    End Class

    ''' <summary>
    ''' A forward-only reader over the rows of one query.
    ''' </summary>
    Public Class OleDbDataReader
        Friend mrdrSqlite As SqliteDataReader

        Public Function Read() As Boolean
            Return mrdrSqlite.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal vstrName As String) As Object
            Get
                Return mrdrSqlite(vstrName)
            End Get
        End Property
    End Class

End Namespace
