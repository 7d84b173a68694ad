Imports System.Data.SqlClient
Imports System.Data.SQLite
Imports System.IO
Imports JalsaRix.Au.DataAccess

Public Class UtilitiesDataTests
    <Fact>
    Public Sub FileDatabaseInsertsAndReadsThroughEveryHelper()
        Dim file = Path.Combine(NewFolder(), "ut.db")
        ' The file is created first, then opened by the constructor below.
        SQLite.createDatabase(file)
        Using db As New SQLite(file)
            db.executeSQL("create table zips (id integer primary key, code text, n integer)")
            Dim params As New List(Of insertParameterSQLite) From {
                New insertParameterSQLite With {.name = "@code", .value = "02134"}, New insertParameterSQLite With {.name = "@n", .value = 1}}
            Assert.Equal(1, db.preparedInsert("insert into zips (code, n) values (@code, @n)", params))
            ' ToParams takes names and values in turn, without the @ the SQL uses.
            db.Execute("insert into zips (code, n) values (@code, @n)", SQLite.ToParams("code", "00501", "n", 2))
            ' The anonymous object's properties become the parameters; 3 is the id of this third
            ' row, and code Nothing stores NULL.
            Assert.Equal(3, db.InsertUpdateSingle("insert into zips (code, n) values (@code, @n)", New With {.code = Nothing, .n = 3}))
            Assert.Equal({"02134", "00501", Nothing}, db.Query(Of String)("select code from zips order by id"))
            Assert.Equal(2L, db.QuerySingle(Of Long)("select n from zips where code = @c", SQLite.ToParams("c", "00501")))
            Assert.Null(db.QuerySingleOrDefault(Of String)("select code from zips where id = 99"))
            ' More than one row makes QuerySingle throw.
            Assert.Throws(Of InvalidOperationException)(Function() db.QuerySingle(Of String)("select code from zips"))
            Dim rows = db.loadDataListSQL("select ID, Code from zips order by id")
            ' Column keys match regardless of case ("CODE" finds Code), and the NULL code comes
            ' back as "" here but as Nothing from Query.
            Assert.Equal("00501", rows(1)("CODE"))
            Assert.Equal("", rows(2)("code"))
            Using dr = db.executeDataReader("select sum(n) from zips")
                Assert.True(dr.Read())
                ' The sum is 1 + 2 + 3 = 6, read as a 64-bit integer.
                Assert.Equal(6L, dr.GetInt64(0))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SaveAsCopiesTheMemoryDatabaseToAFileSavePointsReleaseAndJson1Runs()
        Dim file = Path.Combine(NewFolder(), "copy.db")
        ' With no path the database lives in memory.
        Using mem As New SQLite()
            mem.executeSQL("create table t (v text)")
            mem.BeginSavePoint("ut_save")
            mem.Execute("insert into t values (@v)", SQLite.ToParams("v", "kept"))
            mem.EndSavePoint("ut_save")
            ' Ending a savepoint that was never begun raises SQLiteException.
            Assert.Throws(Of SQLiteException)(Sub() mem.EndSavePoint("never_begun"))
            Using copy = mem.saveAs(file)
                Assert.Equal("kept", copy.QuerySingle(Of String)("select v from t"))
            End Using
            ' Added after the copy, so the file keeps only the kept row while memory holds 2.
            mem.executeSQL("insert into t values ('memory only')")
            Assert.Equal(2L, mem.QuerySingle(Of Long)("select count(*) from t"))
            ' json_object comes from SQLite's JSON1 functions, which this database has.
            Assert.Equal("{""v"":""kept""}", mem.QuerySingle(Of String)("select json_object('v', v) from t limit 1"))
        End Using
        Using reopened As New SQLite(file)
            ' The file exists after saveAs, so opening it is not a new database.
            Assert.False(reopened.CreatedNewDatabaseFile)
            Assert.Equal("kept", reopened.QuerySingle(Of String)("select v from t"))
        End Using
    End Sub

    <Fact>
    Public Sub SqlServerPassesOnAConnectionThatFailsAndRunsAPassedTransactionOnItsConnection()
        ' Port 1 of this machine: nothing listens there.
        Dim db As New SQLServer("Server=127.0.0.1,1;User Id=u;Password=p;Connect Timeout=3")
        ' The failed connection reaches the caller as the SqlException itself.
        Assert.Throws(Of SqlException)(Function() db.Query("select 1"))
        ' With no SQL Server here, an SQLite transaction is the caller's open transaction.
        Using lite As New SQLite()
            lite.executeSQL("create table t (v text)")
            Using tx = lite.Connection().BeginTransaction()
                ' Given a transaction, SQLServer runs on that transaction's connection, here an
                ' SQLite one.
                db.Execute("insert into t values (@v)", New With {.v = "a"}, tx)
                Assert.Equal("a", db.QuerySingle(Of String)("select v from t", Nothing, tx))
                Assert.Null(db.QuerySingle(Of String)("select v from t where v = 'b'", Nothing, tx))
                Assert.Throws(Of InvalidOperationException)(Function() db.QuerySingle("select v from t where v = @v", {New With {.v = "a"}}, tx))
            End Using
            ' The transaction was disposed without a commit, so the insert is rolled back and the
            ' count is 0.
            Assert.Equal(0L, lite.QuerySingle(Of Long)("select count(*) from t"))
        End Using
    End Sub
End Class
