Imports System.Data.SQLite

Imports Dapper

Namespace Au.DataAccess
    Public Class SQLite
        Implements IDisposable

        ''' <summary>
        ''' getNewConnection uses this only when called with an empty string; the constructors
        ''' always pass their own string.
        ''' </summary>
        Public connectionStringDefault As String = ""
        Private ReadOnly _connStringSQLite As String = ""
        ''' <summary>
        ''' Shared by every call made without its own connection; Dispose closes it.
        ''' </summary>
        Friend _friendConnection As SQLiteConnection = Nothing
        Private _inMemoryDB As Boolean = False
        Private _readOnlyDB As Boolean = False
        Private ReadOnly _copiedIntoMemory As Boolean = False
        Private _fileName As String = ""
        Private ReadOnly _originalFullFileName As String = ""
        ''' <summary>
        ''' Only the single-argument constructor sets this, to True when the path did not exist
        ''' before opening.
        ''' </summary>
        Public Property CreatedNewDatabaseFile As Boolean = False

        ''' <summary>
        ''' Both accessors return the same shared connection, never a new one.
        ''' </summary>
        Public Function Connection() As IDbConnection
            Return _friendConnection
        End Function
        Public Function IDBConnection() As IDbConnection
            Return _friendConnection
        End Function
        ''' <summary>
        ''' SQLite gives each ":memory:" connection its own empty database, so this instance's data
        ''' is reachable only through _friendConnection and lasts only while it stays open.
        ''' </summary>
        Sub New()
            _fileName = ":memory:"
            Me._connStringSQLite = "Data Source=:memory:"
            _inMemoryDB = True
            _friendConnection = getNewConnection(Me._connStringSQLite)
        End Sub

        Sub New(ByVal fileName As String)
            ' Either slash becomes the platform's separator, so "data/app.db" is opened as "data\app.db" on Windows.
            fileName = fileName.Replace("/", "\").Replace("\"c, IO.Path.DirectorySeparatorChar)
            _fileName = fileName
            Me._connStringSQLite = $"Data Source={fileName}"
            _inMemoryDB = False
            ' Opening a file that isn't there creates it.
            CreatedNewDatabaseFile = Not IO.File.Exists(fileName)
            _friendConnection = getNewConnection(Me._connStringSQLite)
        End Sub
        ''' <summary>
        ''' additionalParams is pasted in as raw connection-string text, and readOnlyMode adds "read
        ''' only=true". For example, ("a.db", "Pooling=true;", True) becomes "Data
        ''' Source=a.db;Pooling=true;read only=true" once ";;" is collapsed.
        ''' </summary>
        Sub New(fileName As String, additionalParams As String, Optional readOnlyMode As Boolean = False)
            Me._readOnlyDB = readOnlyMode
            _fileName = fileName
            Me._connStringSQLite = $"Data Source={fileName};{additionalParams}{If(readOnlyMode, ";read only=true", "")}"
            Me._connStringSQLite = Me._connStringSQLite.Replace(";;", ";")
            _friendConnection = getNewConnection(Me._connStringSQLite)

            ' Set after opening, so this overrides whatever getNewConnection derived from the
            ' string.
            _inMemoryDB = False
        End Sub

        ''' <summary>
        ''' Makes an empty database file at dbFile without opening a connection.
        ''' </summary>
        Public Shared Sub createDatabase(dbFile As String)
            SQLiteConnection.CreateFile(dbFile)
        End Sub
        ''' <summary>
        ''' Runs on every connection that getNewConnection opens, so SQLite.Interop.dll must be in
        ''' the x64 folder beside the application. sqlite3_json_init is the entry point of SQLite's
        ''' JSON functions.
        ''' </summary>
        Private Sub loadExtensions(conn As SQLiteConnection)
            conn.EnableExtensions(True)
            Dim path = IO.Path.Combine(My.Application.Info.DirectoryPath, "x64", "SQLite.Interop.dll")
            conn.LoadExtension(path, "sqlite3_json_init")
        End Sub
        ''' <summary>
        ''' Completes, opens and prepares a connection and returns it typed as Object. An empty
        ''' connString falls back to connectionStringDefault, then to the constructor's string. A
        ''' string containing neither "data source=" nor ":memory:" is taken as a bare path, so
        ''' "C:\db\a.db" becomes "data source='C:\\db\\a.db';foreign keys=true;;Journal Mode=WAL"
        ''' when writable.
        ''' </summary>
        Function getNewConnection(Optional connString As String = "") As Object
            Dim journal_mode = "WAL"
            ' Shortens _fileName to the part of the name before its first dot, so "data\app.v2.db"
            ' becomes "app"; later calls see only the shortened value.
            If Me._fileName.Length > 0 AndAlso Not Me._fileName = ":memory:" Then
                Dim info As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(Me._fileName)
                Dim nm = info.Name

                If nm.Contains(".") Then
                    Dim parts = nm.Split("."c)
                    Me._fileName = parts(0)
                Else
                    Me._fileName = nm
                End If
            End If
            If connString.Length = 0 Then
                If Me.connectionStringDefault.Length > 0 Then
                    connString = Me.connectionStringDefault
                ElseIf Me._connStringSQLite.Length > 0 Then
                    connString = Me._connStringSQLite
                End If
            Else
                If Not connString.ToLower().Contains(":memory:") AndAlso Not connString.ToLower().Contains("data source=") Then
                    connString = $"data source='{connString.Replace("\", "\\")}'"
                End If
            End If

            connString &= ";foreign keys=true;"

            If connString.ToLower().Contains(":memory:") Then
                Me._inMemoryDB = True
            Else
                Me._inMemoryDB = False
            End If
            ' Once read-only is set, no later call clears it; until then the flag follows whether
            ' the string contains "read only".
            If Not Me._readOnlyDB Then


                If connString.ToLower().Contains("read only") Then
                    Me._readOnlyDB = True
                Else
                    Me._readOnlyDB = False
                End If
            End If
            If Not _readOnlyDB AndAlso journal_mode.Length > 0 Then

                connString &= $";Journal Mode={journal_mode}"
            End If

            Dim conn As New SQLiteConnection(connString)
            conn.Open()

            loadExtensions(conn)
            setDefaultPragmas(conn)
            Return conn
        End Function
        Private Sub setDefaultPragmas(conn As SQLiteConnection)
            If Not Me._readOnlyDB Then
                executeSQL("PRAGMA journal_mode = WAL;", conn)
                executeSQL("PRAGMA synchronous = OFF;", conn)
            End If

            executeSQL("PRAGMA case_sensitive_like = false;", conn)
            executeSQL("PRAGMA foreign_keys = true;", conn)
        End Sub
        ''' <summary>
        ''' Zero or several rows throw here; nothing maps them to Nothing as the SQL Server class
        ''' does.
        ''' </summary>
        Public Function QuerySingle(Of T)(sql As String, Optional param As Object = Nothing, Optional transaction As IDbTransaction = Nothing) As T
            Return SqlMapper.QuerySingle(Of T)(IDBConnection, sql, param, transaction)
        End Function
        Public Function QuerySingle(sql As String, Optional param As Object = Nothing, Optional transaction As IDbTransaction = Nothing) As Object
            Return SqlMapper.QuerySingle(IDBConnection, sql, param, transaction)
        End Function

        ''' <summary>
        ''' No row gives Default(T); more than one row throws.
        ''' </summary>
        Public Function QuerySingleOrDefault(Of T)(sql As String, Optional param As Object = Nothing, Optional transaction As IDbTransaction = Nothing) As T
            Return SqlMapper.QuerySingleOrDefault(Of T)(IDBConnection, sql, param, transaction)
        End Function
        Public Function QuerySingleOrDefault(sql As String, Optional param As Object = Nothing, Optional transaction As IDbTransaction = Nothing) As Object
            Return SqlMapper.QuerySingleOrDefault(IDBConnection, sql, param, transaction)
        End Function

        ''' <summary>
        ''' There is no ToList here: with buffered False, rows stream from the shared connection
        ''' while the caller enumerates, which works because that connection stays open until
        ''' Dispose.
        ''' </summary>
        Public Function Query(Of T)(sql As String, Optional param As Object = Nothing, Optional transaction As IDbTransaction = Nothing, Optional buffered As Boolean = True, Optional commandTimeout? As Integer = Nothing, Optional commandType? As CommandType = Nothing) As IEnumerable(Of T)
            Return SqlMapper.Query(Of T)(IDBConnection, sql, param, transaction, buffered, commandTimeout, commandType)
        End Function
        Public Function Query(sql As String, Optional param As Object = Nothing, Optional transaction As IDbTransaction = Nothing, Optional buffered As Boolean = True, Optional commandTimeout? As Integer = Nothing, Optional commandType? As CommandType = Nothing) As IEnumerable(Of Object)
            Return SqlMapper.Query(IDBConnection, sql, param, transaction, buffered, commandTimeout, commandType)
        End Function
        ''' <summary>
        ''' The check looks for the exact text ";Select last_insert_rowid()" in any case, so "...;
        ''' SELECT last_insert_rowid()" with a space does not match and gets a second select
        ''' appended. last_insert_rowid is 64-bit, and CInt throws OverflowException above
        ''' 2,147,483,647.
        ''' </summary>
        Public Function InsertUpdateSingle(sql As String, dataObject As Object, Optional transaction As IDbTransaction = Nothing) As Integer
            If Not sql.ToLower().Contains(";Select last_insert_rowid()".ToLower()) Then sql += ";Select last_insert_rowid()"

            Return CInt(SqlMapper.ExecuteScalar(IDBConnection, sql, dataObject, transaction))
        End Function
        Public Function InsertUpdateSingle(Of T)(sql As String, dataObject As T, Optional transaction As IDbTransaction = Nothing) As Integer
            If Not sql.ToLower().Contains(";Select last_insert_rowid()".ToLower()) Then sql += ";Select last_insert_rowid()"

            Return CInt(SqlMapper.ExecuteScalar(IDBConnection, sql, dataObject, transaction))
        End Function
        ''' <summary>
        ''' This overload only looks for "last_insert_rowid", so any SQL that already mentions it is
        ''' sent unchanged.
        ''' </summary>
        Public Function InsertUpdateSingle(sql As String, fldValuePairs As Dictionary(Of String, Object), Optional transaction As IDbTransaction = Nothing) As Integer
            If Not sql.ToLower().Contains("last_insert_rowid") Then sql += ";Select last_insert_rowid()"

            Return CInt(SqlMapper.ExecuteScalar(IDBConnection, sql, fldValuePairs, transaction))

        End Function
        ''' <summary>
        ''' Parameters come from the properties of params, or in the next overload from dictionary
        ''' keys such as those ToParams builds.
        ''' </summary>
        Sub Execute(sql As String, params As Object, Optional transaction As IDbTransaction = Nothing)
            SqlMapper.Execute(IDBConnection, sql, params, transaction)
        End Sub

        Sub Execute(sql As String, fldValuePairs As Dictionary(Of String, Object), Optional transaction As IDbTransaction = Nothing)
            SqlMapper.Execute(IDBConnection, sql, fldValuePairs, transaction)
        End Sub
        ''' <summary>
        ''' Returns a dictionary object { { "field1", 1234 }, {"field2", "some string" }
        ''' </summary>
        ''' <param name="p">Params as field name value pairs</param>
        Public Shared Function ToParams(ParamArray p() As Object) As Dictionary(Of String, Object)
            Dim ht As New Dictionary(Of String, Object)()
            ' Arguments are read as name, value pairs. An odd count makes p(i + 1) throw
            ' IndexOutOfRangeException, and a repeated name makes Add throw ArgumentException, as
            ' in ToParams("@id", 5, "@id", 6).
            For i = 0 To p.Length - 1 Step 2
                ht.Add(p(i).ToString(), p(i + 1))

            Next
            Return ht
        End Function

        ''' <summary>
        ''' Executes non-querying SQL directly on the supplied, or, if not supplied, the default current connection
        ''' </summary>
        ''' <param name="sql">SQL to be executed (non-querying)</param>
        ''' <param name="conn">Connection # to use</param>
        Public Sub executeSQL(sql As String, Optional conn As IDbConnection = Nothing)

            Using cmd As New SQLiteCommand()


                cmd.Connection = getConn(conn)
                cmd.CommandTimeout = 64000

                cmd.CommandText = sql

                cmd.ExecuteNonQuery()

            End Using

        End Sub
        ''' <summary>
        ''' Allows execution of already prepared insert sql statements and returns the last_insert_rowid() function
        ''' </summary>
        ''' <param name="sql">SQL statement</param>
        ''' <param name="params">List of parameters for formatting</param>
        ''' <param name="conn">Optional active connection</param>
        ''' <returns>Row id of successful insert</returns>
        Public Function preparedInsert(sql As String, params As List(Of insertParameterSQLite), Optional conn As IDbConnection = Nothing) As Integer

            ' A select is appended only when the lowercased SQL lacks "last_insert_rowid()". The
            ' command is bound directly, with no transaction attached to it.
            If Not sql.ToLower().Contains("last_insert_rowid()") Then sql += ";Select last_insert_rowid()"
            Dim id As Integer
            Using cmd As New SQLiteCommand()


                cmd.Connection = getConn(conn)
                cmd.CommandText = sql


                ' Each name must match a placeholder in sql, such as "@a" for "VALUES(@a)".
                For Each p In params
                    cmd.Parameters.AddWithValue(p.name, p.value)
                Next
                id = CInt(cmd.ExecuteScalar())
            End Using

            Return id
        End Function

        ''' <summary>
        ''' Falls back to the shared connection when the caller passes Nothing.
        ''' </summary>
        Private Function getConn(conn As SQLiteConnection) As SQLiteConnection

            Return If(conn Is Nothing, _friendConnection, conn)
        End Function

        ''' <summary>
        ''' The backup copies the whole main database into the target in one step (-1 pages).
        ''' Because the target is opened through getNewConnection, this instance's _fileName,
        ''' _inMemoryDB and _readOnlyDB describe the target file afterwards. The returned instance
        ''' opens its own connection, which the caller must dispose.
        ''' </summary>
        Public Function saveAs(filename As String, Optional overwrite As Boolean = False) As SQLite
            ' The backup replaces an existing file's contents either way; overwrite only deletes
            ' the file first.
            If overwrite AndAlso My.Computer.FileSystem.FileExists(filename) Then
                My.Computer.FileSystem.DeleteFile(filename)
            End If
            Dim memDB As String = "main"
            Dim connStr = $"Data Source={filename}"

            ' The temporary target connection closes before the returned instance opens the same
            ' file.
            Using memConn = getNewConnection(connStr)
                _friendConnection.BackupDatabase(memConn, memDB, memDB, -1, Nothing, -1)
            End Using
            Return New SQLite(filename)

        End Function
        ''' <summary>
        ''' name is placed straight into the SQL text. Savepoints nest, and releasing an outer name
        ''' also releases every savepoint opened after it; releasing the outermost one commits when
        ''' no BEGIN is active.
        ''' </summary>
        Public Sub BeginSavePoint(name As String)
            SqlMapper.Execute(IDBConnection, $"SAVEPOINT {name}")

        End Sub
        Public Sub EndSavePoint(name As String)
            SqlMapper.Execute(IDBConnection, $"RELEASE SAVEPOINT {name}")
        End Sub
        ''' <summary>
        ''' The caller owns the returned reader and must dispose it; the shared connection stays
        ''' open. The constructor's command text is replaced by sql before execution, so only sql
        ''' runs, with a 32000-second timeout.
        ''' </summary>
        Public Function executeDataReader(sql As String) As SQLiteDataReader
            Dim dr As SQLiteDataReader

            Try
                Dim conn = getConn(Nothing)

                ' Disposed while its reader is open, the command is released when the reader closes.
                Using cmd As New SQLiteCommand("Set net_write_timeout=99999; Set net_read_timeout=99999", conn)


                    cmd.CommandText = sql
                    cmd.CommandTimeout = 32000
                    dr = cmd.ExecuteReader()
                End Using

            Catch ex As SQLiteException
                Throw ex
            End Try


            Return dr
        End Function


        Public Delegate Sub rowReadSQLite(dr As SQLiteDataReader, ByRef cancelRead As Boolean)
        Public Delegate Sub readProgressSQLite(pctComplete As Integer, rowsRead As Integer)



        ''' <summary>
        ''' Loads every row into memory as a dictionary keyed by column name, ignoring case. When
        ''' two columns share a name, such as "id" from both sides of a join, only the first is
        ''' kept. NULL becomes an empty string because DBNull &amp; "" yields "". With maxRows fixed
        ''' at -1, the row limit never applies.
        ''' </summary>
        Private Function executeDataReaderAndLoadList(sql As String) As List(Of Dictionary(Of String, Object))
            Dim rows As List(Of Dictionary(Of String, Object)) = New List(Of Dictionary(Of String, Object))()
            Dim rowCount As Integer = 0
            Dim maxRows As Integer = -1
            Using dr = executeDataReader(sql)
                While dr.Read()
                    Dim flds As Dictionary(Of String, Object) = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

                    For fld = 0 To dr.FieldCount - 1
                        If Not flds.ContainsKey(dr.GetName(fld)) Then
                            Dim val As Object = dr.GetValue(fld)
                            If IsDBNull(val) Then
                                val = dr.GetValue(fld) & ""
                            End If
                            flds.Add(dr.GetName(fld), val)
                        End If

                    Next

                    rowCount += 1
                    rows.Add(flds)
                    If maxRows > 0 AndAlso rowCount >= maxRows Then Exit While
                End While
            End Using


            Return rows
        End Function
        ''' <summary>
        ''' Holds the whole result in memory, so very large queries cost memory in proportion.
        ''' </summary>
        Public Function loadDataListSQL(sql As String) As List(Of Dictionary(Of String, Object))
            Return executeDataReaderAndLoadList(sql)
        End Function


        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' disposedValue is set whatever the branches did, so any later call does nothing.
            If Not Me.disposedValue Then
                If disposing Then
                    If _friendConnection IsNot Nothing Then


                        If _copiedIntoMemory Then
                            Using newFile = saveAs(_originalFullFileName, True)

                            End Using
                        End If


                        ' Close, Dispose and clearing the field happen only while the connection
                        ' is not already closed; a closed one keeps its reference.
                        If _friendConnection.State <> ConnectionState.Closed Then
                            _friendConnection.Close()
                            _friendConnection.Dispose()
                            _friendConnection = Nothing
                        End If
                    End If
                End If

            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
        End Sub

    End Class
    ''' <summary>
    ''' One named value for preparedInsert; name must match a placeholder in its SQL.
    ''' </summary>
    Public Class insertParameterSQLite
        Public name As String, value As Object
        Sub New()

        End Sub
    End Class
End Namespace
