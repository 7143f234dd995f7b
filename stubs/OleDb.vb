' Stand-in for the System.Data.OleDb types the pages call: Mono does not implement OleDb and
' Windows' OLE DB providers can't be had here. It hands on to MariaDB through MySqlConnector.
' The connection string keeps its OLE DB form; the Provider key is dropped, the rest handed on.
' Parameters stay unnamed, so MySqlConnector fills the ? placeholders in order, as OLE DB does.
Imports MySqlConnector

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Connection As MySqlConnection

        Public Sub New(ByVal connectionString As String)
            Dim builder As New Common.DbConnectionStringBuilder()
            builder.ConnectionString = connectionString
            builder.Remove("Provider")
            Connection = New MySqlConnection(builder.ConnectionString)
        End Sub

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub

        Public Function BeginTransaction() As OleDbTransaction
            Return New OleDbTransaction(Connection.BeginTransaction())
        End Function
    End Class

    Public Class OleDbTransaction
        Friend ReadOnly Transaction As MySqlTransaction

        Friend Sub New(ByVal transaction As MySqlTransaction)
            Me.Transaction = transaction
        End Sub

        Public Sub Commit()
            Transaction.Commit()
        End Sub

        Public Sub Rollback()
            Transaction.Rollback()
        End Sub
    End Class

    Public Class OleDbParameter
        Friend ReadOnly Parameter As New MySqlParameter()

        Public Sub New(ByVal name As String, ByVal value As Object)
            ' Unlike the real OleDbParameter, which keeps name as ParameterName, this stub
            ' discards it.
            Parameter.Value = value
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Private ReadOnly parameters As MySqlParameterCollection

        Friend Sub New(ByVal parameters As MySqlParameterCollection)
            Me.parameters = parameters
        End Sub

        Public Function Add(ByVal parameter As OleDbParameter) As OleDbParameter
            parameters.Add(parameter.Parameter)
            Return parameter
        End Function

        Public Function AddWithValue(ByVal name As String, ByVal value As Object) As OleDbParameter
            Return Add(New OleDbParameter(name, value))
        End Function
    End Class

    Public Class OleDbCommand
        Private ReadOnly command As MySqlCommand
        Public ReadOnly Parameters As OleDbParameterCollection

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            command = New MySqlCommand(sql, connection.Connection)
            Parameters = New OleDbParameterCollection(command.Parameters)
        End Sub

        Public WriteOnly Property Transaction() As OleDbTransaction
            Set(ByVal value As OleDbTransaction)
                ' Nothing throws here, while the real OleDbCommand accepts Nothing to clear the
                ' transaction; the real property can also be read.
                command.Transaction = value.Transaction
            End Set
        End Property

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(command.ExecuteReader())
        End Function

        Public Function ExecuteNonQuery() As Integer
            Return command.ExecuteNonQuery()
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly reader As MySqlDataReader

        Friend Sub New(ByVal reader As MySqlDataReader)
            Me.reader = reader
        End Sub

        Public Function Read() As Boolean
            Return reader.Read()
        End Function

        Default Public ReadOnly Property Item(ByVal index As Integer) As Object
            Get
                Return reader(index)
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return reader(name)
            End Get
        End Property

        Public Sub Close()
            reader.Close()
        End Sub
    End Class

End Namespace
