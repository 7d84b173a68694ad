' Every method except ExecuteScalar goes through Dapper and picks its connection the same way.
' With no transaction, GetNewConnection opens one from ConnectionString and the Using block
' disposes it when the method returns. With a transaction, con stays Nothing, the Using block has
' nothing to dispose, and If(con, transaction.Connection) falls through to the transaction's
' connection. Results are read fully, through ToList or a scalar, before the block ends. The
' insert helpers append SCOPE_IDENTITY so the new key comes back as an Integer. ExecuteScalar uses
' ADO.NET directly and opens its own connection on every call.
Imports Dapper
Imports System.Data.SqlClient

Namespace Au.DataAccess
''' <summary>
''' Runs SQL Server queries and commands, opening a fresh connection for every call and disposing it
''' when the call returns. A call given a transaction runs on the transaction's own connection instead,
''' which stays open.
''' </summary>
Public Class SQLServer
    ''' <summary>
    ''' Read anew on each GetNewConnection call, so a change affects only calls made after it.
    ''' </summary>
    Public Property ConnectionString As String = ""

    Sub New(connStr As String)
        ConnectionString = connStr
    End Sub

    ''' <summary>
    ''' The caller owns the returned open connection; each method here wraps it in a Using block.
    ''' </summary>
    Public Function GetNewConnection() As SqlConnection
        Try
            Dim conn As New SqlConnection(ConnectionString)
            conn.Open()
            Return conn
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' ToList reads every row inside the Using block. Without it, a call with buffered False would
    ''' stream rows after the connection had been disposed, so the result here is always a fully
    ''' loaded list.
    ''' </summary>
    Public Function Query(Of T)(sql As String, Optional param As Object = Nothing, Optional transaction As IDbTransaction = Nothing, Optional buffered As Boolean = True, Optional commandTimeout? As Integer = Nothing, Optional commandType? As CommandType = Nothing) As IEnumerable(Of T)
        ' When a transaction is given, con is Nothing and VB skips Dispose for a Nothing resource,
        ' so the transaction's connection stays open for later calls.
        Using con As IDbConnection = If(transaction Is Nothing, GetNewConnection(), Nothing)
            Return Dapper.SqlMapper.Query(Of T)(If(con, transaction.Connection), sql, param, transaction, buffered, commandTimeout, commandType).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Same connection rule and ToList as the generic Query, but each row comes back as Dapper's
    ''' dynamic row object.
    ''' </summary>
    Public Function Query(sql As String, Optional param As Object = Nothing, Optional transaction As IDbTransaction = Nothing, Optional buffered As Boolean = True, Optional commandTimeout? As Integer = Nothing, Optional commandType? As CommandType = Nothing) As IEnumerable(Of Object)
        Using con As IDbConnection = If(transaction Is Nothing, GetNewConnection(), Nothing)
            Return Dapper.SqlMapper.Query(If(con, transaction.Connection), sql, param, transaction, buffered, commandTimeout, commandType).ToList()
        End Using
    End Function

    ''' <summary>
    ''' Zero rows or more than one row raise InvalidOperationException from LINQ's Single here, which
    ''' is mapped to Nothing. For a value type T this means its default, such as 0 for Integer. Any
    ''' other error reaches the caller.
    ''' </summary>
    Public Function QuerySingle(Of T)(sql As String, Optional param As Object = Nothing, Optional transaction As IDbTransaction = Nothing) As T
        Using con As IDbConnection = If(transaction Is Nothing, GetNewConnection(), Nothing)
            Try
                Return Dapper.SqlMapper.QuerySingle(Of T)(If(con, transaction.Connection), sql, param, transaction)
            Catch ex As InvalidOperationException When ex.TargetSite.DeclaringType Is GetType(Enumerable)
                Return Nothing
            End Try

        End Using
    End Function
    ''' <summary>
    ''' Untyped form of QuerySingle: no row or several rows give Nothing under the same filter.
    ''' </summary>
    Public Function QuerySingle(sql As String, Optional param As Object = Nothing, Optional transaction As IDbTransaction = Nothing) As Object
        Using con As IDbConnection = If(transaction Is Nothing, GetNewConnection(), Nothing)
            Try
                Return Dapper.SqlMapper.QuerySingle(If(con, transaction.Connection), sql, param, transaction)
            Catch ex As InvalidOperationException When ex.TargetSite.DeclaringType Is GetType(Enumerable)
                Return Nothing
            End Try

        End Using
    End Function

    ''' <summary>
    ''' No row gives Default(T) without an exception, but more than one row still throws, because no
    ''' filter maps it here.
    ''' </summary>
    Public Function QuerySingleOrDefault(Of T)(sql As String, Optional param As Object = Nothing, Optional transaction As IDbTransaction = Nothing) As T
        Using con As IDbConnection = If(transaction Is Nothing, GetNewConnection(), Nothing)
            Return Dapper.SqlMapper.QuerySingleOrDefault(Of T)(If(con, transaction.Connection), sql, param, transaction)
        End Using
    End Function
    Public Function QuerySingleOrDefault(sql As String, Optional param As Object = Nothing, Optional transaction As IDbTransaction = Nothing) As Object
        Using con As IDbConnection = If(transaction Is Nothing, GetNewConnection(), Nothing)
            Return Dapper.SqlMapper.QuerySingleOrDefault(If(con, transaction.Connection), sql, param, transaction)
        End Using
    End Function
    Public Function InsertUpdateSingle(sql As String, dataObject As Object, Optional transaction As IDbTransaction = Nothing) As Integer
        Dim rowID As Integer = 0
        ' Both sides are lowercased, so SQL that already selects scope_identity() in any casing is
        ' sent unchanged.
        If Not sql.ToLower().Contains("SCOPE_IDENTITY".ToLower()) Then sql += ";SELECT SCOPE_IDENTITY();"

        Using con As IDbConnection = If(transaction Is Nothing, GetNewConnection(), Nothing)
            rowID = CInt(Dapper.SqlMapper.ExecuteScalar(If(con, transaction.Connection), sql, dataObject, transaction))
        End Using

        Return rowID
    End Function
    ''' <summary>
    ''' Behaves like the Object overload; T only fixes the type Dapper reads parameter properties
    ''' from.
    ''' </summary>
    Public Function InsertUpdateSingle(Of T)(sql As String, dataObject As T, Optional transaction As IDbTransaction = Nothing) As Integer
        If Not sql.ToLower().Contains("SCOPE_IDENTITY".ToLower()) Then sql += ";SELECT SCOPE_IDENTITY();"

        Using con As IDbConnection = If(transaction Is Nothing, GetNewConnection(), Nothing)
            Return CInt(Dapper.SqlMapper.ExecuteScalar(If(con, transaction.Connection), sql, dataObject, transaction))
        End Using
    End Function
    Public Function InsertUpdateSingle(sql As String, fldValuePairs As Dictionary(Of String, Object), Optional transaction As IDbTransaction = Nothing) As Integer
        Dim rowID As Integer = 0
        If Not sql.ToLower().Contains("SCOPE_IDENTITY".ToLower()) Then sql += ";SELECT SCOPE_IDENTITY();"

        Using con As IDbConnection = If(transaction Is Nothing, GetNewConnection(), Nothing)
            rowID = CInt(Dapper.SqlMapper.ExecuteScalar(If(con, transaction.Connection), sql, fldValuePairs, transaction))
        End Using

        Return rowID
    End Function

    ''' <summary>
    ''' Runs sql without parameters and discards Dapper's affected-row count.
    ''' </summary>
    Public Sub Execute(sql As String, Optional transaction As IDbTransaction = Nothing)
        Using con As IDbConnection = If(transaction Is Nothing, GetNewConnection(), Nothing)
            Dapper.SqlMapper.Execute(If(con, transaction.Connection), sql, Nothing, transaction)
        End Using
    End Sub
    Public Sub Execute(sql As String, params As Object, Optional transaction As IDbTransaction = Nothing)
        Using con As IDbConnection = If(transaction Is Nothing, GetNewConnection(), Nothing)
            Dapper.SqlMapper.Execute(If(con, transaction.Connection), sql, params, transaction)
        End Using
    End Sub
    Public Sub Execute(sql As String, fldValuePairs As Dictionary(Of String, Object), Optional transaction As IDbTransaction = Nothing)
        Using con As IDbConnection = If(transaction Is Nothing, GetNewConnection(), Nothing)
            Dapper.SqlMapper.Execute(If(con, transaction.Connection), sql, fldValuePairs, transaction)
        End Using

    End Sub

    ''' <summary>
    ''' Takes no parameters or transaction. The first column of the first row goes through CInt, and
    ''' a result with no rows gives Nothing, which CInt turns into 0. For example, "SELECT COUNT(*)
    ''' FROM t" over 7 rows returns 7.
    ''' </summary>
    Public Function ExecuteScalar(sql As String) As Integer
        Dim result As Integer = 0

        Using conn As SqlConnection = GetNewConnection()
            Try
                ' A timeout of 300 seconds, far above ADO.NET's 30-second default, lets long
                ' statements finish.
                Using cmmd As New SqlCommand() With {
                    .Connection = conn,
                    .CommandText = sql,
                    .CommandTimeout = 300
                }
                    result = CInt(cmmd.ExecuteScalar())
                End Using

            Catch ex As Exception
                Throw
            End Try
        End Using

        Return result
    End Function
End Class
End Namespace
