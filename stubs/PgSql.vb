' Stand-in for the commercial Devart.Data.PostgreSql provider, which the package registry does not
' serve: only what DBConnection calls, with all the work handed on to Npgsql.
Namespace Devart.Data.PostgreSql

    Public Class PgSqlConnection
        Friend ReadOnly Npg As NpgsqlConnection

        Public Sub New(ByVal ConnectionString As String)
            Npg = New NpgsqlConnection(ConnectionString)
        End Sub

        Public Sub Open()
            Npg.Open()
        End Sub

        Public Function BeginTransaction() As PgSqlTransaction
            Return New PgSqlTransaction(Npg.BeginTransaction())
        End Function
    End Class

    Public Class PgSqlTransaction
        Friend ReadOnly Npg As NpgsqlTransaction

        Friend Sub New(ByVal Transaction As NpgsqlTransaction)
            Npg = Transaction
        End Sub

        Public Sub Commit()
            Npg.Commit()
        End Sub

        Public Sub Rollback()
            Npg.Rollback()
        End Sub
    End Class

    Public Class PgSqlCommand
        Private ReadOnly Npg As NpgsqlCommand

        Public Sub New(ByVal CommandText As String, ByVal Connection As PgSqlConnection, Optional ByVal Transaction As PgSqlTransaction = Nothing)
            Npg = New NpgsqlCommand(CommandText, Connection.Npg, If(Transaction Is Nothing, Nothing, Transaction.Npg))
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Return Npg.ExecuteNonQuery()
        End Function

        ''' <summary>
        ''' This stub's ExecuteReader is typed as IDataReader, whereas Devart's
        ''' PgSqlCommand.ExecuteReader returns its own PgSqlDataReader.
        ''' </summary>
        Public Function ExecuteReader() As IDataReader
            Return Npg.ExecuteReader()
        End Function
    End Class

End Namespace
