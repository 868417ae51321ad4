' Stand-in for System.Data.OleDb, which works on Windows only: each class hands its work on to SQLite (Microsoft.Data.Sqlite).
Imports Microsoft.Data.Sqlite

Namespace System.Data.OleDb
    Public Class OleDbConnection
        Inherits SqliteConnection
    End Class

    Public Class OleDbCommand
        Inherits SqliteCommand
    End Class

    Public Class OleDbDataAdapter
        Inherits Common.DbDataAdapter
    End Class

    ' Only declared by its caller, never used.
    Public Class OleDbDataReader
    End Class
End Namespace
