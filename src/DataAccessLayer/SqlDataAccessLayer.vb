Imports System.Data.SqlClient

Namespace DataAccessLayer
''' <summary>
''' Runs stored procedures and SQL text over one SqlConnection. Parameters stay on the command
''' until a caller clears them, and once BeginTransaction has run every command runs inside that
''' transaction. Server errors leave as the DataAccessLayerException kinds.
''' </summary>
Public Class SqlDataAccessLayer
    Implements IDisposable

    Private _connection As SqlConnection
    Private ReadOnly _command As New SqlCommand()
    Private ReadOnly _transaction As New DataAccessLayerTransaction()

#Region " Properties "
    ''' <summary>
    ''' A stored procedure's name, or SQL text when the value holds a space.
    ''' </summary>
    Public Property Query() As String
        Get
            Return _command.CommandText
        End Get
        Set(ByVal value As String)
            _command.CommandText = value
            _command.CommandType = If(value.Contains(" "), CommandType.Text, CommandType.StoredProcedure)
        End Set
    End Property

    Public ReadOnly Property Parameters() As SqlParameterCollection
        Get
            Return _command.Parameters
        End Get
    End Property

    ''' <summary>
    ''' Stays usable after Dispose, so a caller's Catch can still call Rollback: a transaction that
    ''' the closed connection already ended is left as it is.
    ''' </summary>
    Public ReadOnly Property Transaction() As DataAccessLayerTransaction
        Get
            Return _transaction
        End Get
    End Property
#End Region

#Region " Methods "
    ''' <summary>
    ''' Opens the connection. Nothing as commandTimeout keeps SqlCommand's default.
    ''' </summary>
    Public Sub CreateConnection(ByVal connectionString As String, Optional ByVal commandTimeout As Integer? = Nothing)
        _connection = New SqlConnection(connectionString)
        _command.Connection = _connection
        If commandTimeout.HasValue Then _command.CommandTimeout = commandTimeout.Value
        Try
            _connection.Open()
        Catch ex As SqlException
            Throw TranslateException(ex)
        End Try
    End Sub

    ''' <summary>
    ''' A parameter of that name already on the command takes the new value.
    ''' </summary>
    Public Sub AddParameter(ByVal name As String, ByVal value As Object)
        If _command.Parameters.Contains(name) Then
            _command.Parameters(name).Value = value
        Else
            _command.Parameters.AddWithValue(name, value)
        End If
    End Sub

    Public Sub BeginTransaction()
        _transaction.SqlTransaction = _connection.BeginTransaction()
        _command.Transaction = _transaction.SqlTransaction
    End Sub

    Public Sub CommitTransaction()
        _transaction.SqlTransaction.Commit()
    End Sub

    Public Function ExecuteDataSet() As DataSet
        Dim ds As New DataSet()
        Try
            Using adapter As New SqlDataAdapter(_command)
                adapter.Fill(ds)
            End Using
        Catch ex As SqlException
            Throw TranslateException(ex)
        End Try
        Return ds
    End Function

    Public Function ExecuteDataTable() As DataTable
        Dim dt As New DataTable()
        Try
            Using adapter As New SqlDataAdapter(_command)
                adapter.Fill(dt)
            End Using
        Catch ex As SqlException
            Throw TranslateException(ex)
        End Try
        Return dt
    End Function

    Public Function ExecuteNonQuery() As Integer
        Try
            Return _command.ExecuteNonQuery()
        Catch ex As SqlException
            Throw TranslateException(ex)
        End Try
    End Function

    Public Function ExecuteScalar() As Object
        Try
            Return _command.ExecuteScalar()
        Catch ex As SqlException
            Throw TranslateException(ex)
        End Try
    End Function

    Public Function ExecuteScalarInt() As Integer
        Return Convert.ToInt32(ExecuteScalar())
    End Function

    ''' <summary>
    ''' Closing the connection rolls back a transaction that was not committed.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _command.Dispose()
        If _connection IsNot Nothing Then _connection.Dispose()
    End Sub

    Private Shared Function TranslateException(ByVal ex As SqlException) As DataAccessLayerException
        Select Case ex.Number
            Case 2627, 2601
                Return New DataAccessLayerUniqueConstraintException(ex.Message, ex)
            Case 547
                Return New DataAccessLayerForeignKeyException(ex.Message, ex)
            Case 1205
                Return New DataAccessLayerDeadLockException(ex.Message, ex)
            Case 18456
                Return New DataAccessLayerLoginException(ex.Message, ex)
            Case Else
                Return New DataAccessLayerException(ex.Message, ex)
        End Select
    End Function
#End Region

End Class

''' <summary>
''' The data access layer's transaction. Rollback does nothing when no transaction was begun or
''' when it has already ended.
''' </summary>
Public Class DataAccessLayerTransaction
    Friend Property SqlTransaction As SqlTransaction

    Public Sub Rollback()
        If SqlTransaction IsNot Nothing AndAlso SqlTransaction.Connection IsNot Nothing Then SqlTransaction.Rollback()
    End Sub
End Class
End Namespace
