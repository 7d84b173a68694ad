Imports JalsaRix.Au.DataAccess

Public Class SQLiteTests
    <Fact>
    Public Sub InMemoryDatabaseStoresRowsAndRunsJson1()
        Using db As New SQLite()
            db.executeSQL("create table t (id integer primary key, name text)")
            Dim id = db.InsertUpdateSingle("insert into t (name) values (@name)", SQLite.ToParams("name", "alpha"))
            Assert.Equal(1, id)
            Assert.Equal("alpha", db.QuerySingle(Of String)("select name from t where id = @id", New With {.id = id}))
            Assert.Equal("{""n"":""alpha""}", db.QuerySingle(Of String)("select json_object('n', name) from t"))
        End Using
    End Sub
End Class
