Imports SKYPECHATREMOVE.Data
Imports Xunit

Public Class StoreAndViewTests
    <Fact>
    Public Sub TheStoreKeysResultsByStatementAndValues()
        ' The store holds results in memory, so no table is needed for this test.
        Dim db As New dataAccess(client.getOdbc(connectionString()))
        Dim result As New DataTable
        db.store("SELECT * FROM t WHERE id = @id", row("@id", 1)) = result
        ' The statement part of the key ignores letter case and surrounding spaces, so this lookup
        ' finds the entry stored above.
        Assert.Same(result, db.store(" select * from T where ID = @id ", row("@id", 1)))
        ' The parameter values are part of the key, so @id = 2 is a different entry.
        Assert.False(db.store.contains("SELECT * FROM t WHERE id = @id", row("@id", 2)))

        ' setKey makes "SELECT 2" the current key; containsKey with no argument and keyItem both
        ' work against that current key.
        db.store.setKey("SELECT 2")
        Assert.False(db.store.containsKey())
        db.store.keyItem = "two"
        Assert.True(db.store.containsKey("select 2"))
        Assert.Equal("two", db.store.keyItem)

        ' Closing the connection also empties the store.
        db.close()
        Assert.False(db.store.contains("SELECT * FROM t WHERE id = @id", row("@id", 1)))
    End Sub

    Private Function people() As DataTable
        Dim table As New DataTable
        table.Columns.Add("id", GetType(Integer))
        table.Columns.Add("name", GetType(String))
        table.Rows.Add(1, "Ada")
        table.Rows.Add(2, "Alan")
        table.Rows.Add(3, "Ada")
        Return table
    End Function

    <Fact>
    Public Sub DataViewRowsAndFieldsAreFoundByTheirSortKeys()
        Dim table As DataTable = people()
        Dim ds As New DataSet
        ds.Tables.Add(table)
        ' The find helpers search through the DefaultView's sort, so Sort must name the column
        ' being matched; "Table1" is the name a DataSet gives a table added without one.
        table.DefaultView.Sort = "name"
        Assert.Equal(2, functions.findDVRows(ds, "Table1", New ArrayList From {"Ada"}).Length)
        ' Only one row is named "Alan", so findDVRow returns it and its id is 2.
        Assert.Equal(2, functions.findDVRow(ds, "Table1", New ArrayList From {"Alan"})("id"))
        Assert.Null(functions.findDVRow(table, New ArrayList From {"Grace"}))
        ' Resorting by id makes the keys below ids instead of names.
        table.DefaultView.Sort = "id"
        Assert.Equal("Alan", functions.findDVfield(ds, "Table1", "name", New ArrayList From {2}))
        ' The key may be given as an ArrayList, an Object array or a single object.
        Assert.Equal("Ada", functions.findDVfield(table, "name", New Object() {3}))
        Assert.Equal("Ada", functions.findDVfield(table, "name", CObj(1)))
        table.Rows(0)("name") = DBNull.Value
        ' A DBNull field gives Nothing, the same result as a key with no row.
        Assert.Null(functions.findDVfield(table, "name", CObj(1)))
        Assert.Null(functions.findDVfield(table, "name", CObj(9)))
    End Sub

    <Fact>
    Public Sub SqlAndRowHelpers()
        ' Each value becomes "column =value", joined by OR, with strings quoted and an inner
        ' single quote doubled.
        Assert.Equal("name ='Ada' OR name ='O''Neil'", functions.sqlRepeatOperatorClause(New String() {"Ada", "O'Neil"}, "name"))
        ' With AND and an empty fourth argument, the numbers appear unquoted.
        Assert.Equal("id =1 AND id =2", functions.sqlRepeatOperatorClause(New ArrayList From {1, 2}, "id", "AND", ""))
        ' A single string rather than a collection gives Nothing.
        Assert.Null(functions.sqlRepeatOperatorClause("Ada", "name"))

        Dim table As DataTable = people()
        functions.clearRowValues(table.Rows(0))
        ' The test expects the id value kept while the name becomes DBNull.
        Assert.Equal(New Object() {1, DBNull.Value}, table.Rows(0).ItemArray)

        Assert.Equal(functions.basicType.isNumeric, functions.getBasicType(GetType(Long)))
        Assert.Equal(functions.basicType.isDate, functions.getBasicType(GetType(DateTime)))
        Assert.Equal(functions.basicType.isBoolean, functions.getBasicType(GetType(Boolean)))
        ' A Byte array counts as binary, while other arrays such as Integer() count as arrays.
        Assert.Equal(functions.basicType.isBinary, functions.getBasicType(GetType(Byte())))
        Assert.Equal(functions.basicType.isArray, functions.getBasicType(GetType(Integer())))
        ' A type with no other match, such as Guid, falls back to text.
        Assert.Equal(functions.basicType.isText, functions.getBasicType(GetType(Guid)))
        Assert.Equal(functions.parameterPrefix & "id", functions.getParameterName("id"))
    End Sub
End Class
