Imports SKYPECHATREMOVE.Data
Imports Xunit

Public Class SchemaTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for each Fact, so this field and the constructor
    ''' below run again before every test.
    ''' </summary>
    Private ReadOnly db As dataAccess = withTable("t_schema", "name VARCHAR(50), age INT")

    Public Sub New()
        ' Dropping cached schemas first means every test reads the table's schema fresh, so a
        ' schema cached earlier in the process cannot leak into the cache assertions below.
        db.clearCachedSchemasData()
    End Sub

    <Fact>
    Public Sub TheSchemaOfATableIsRead()
        Dim schema As DataTable = db.getSchemaTable("t_schema")
        Assert.Equal("t_schema", schema.TableName)
        ' The test expects the id column first, ahead of the two declared columns, in the table's
        ' own column order.
        Assert.Equal({"id", "name", "age"}, schema.Rows.Cast(Of DataRow).Select(Function(r) r("ColumnName").ToString))
        ' The column name is matched regardless of case, and a VARCHAR column is reported with the
        ' .NET type String.
        Assert.Equal(GetType(String), db.getSchemaData("t_schema", "NAME", dataAccess.schemaColumn.DataType))
        Assert.Equal("id", db.getIdentityColumnName("t_schema"))
    End Sub

    <Fact>
    Public Sub TablesAndColumnsAreLookedUp()
        Assert.True(db.isDbTableExists("t_schema"))
        Assert.False(db.isDbTableExists("t_no_such_table"))
        Assert.True(db.isDbColumnExists("t_schema", "Age"))
        Assert.False(db.isDbColumnExists("t_schema", "height"))
        ' An unknown column raises a plain Exception whose message names it as table.column.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() db.getSchemaData("t_schema", "height", dataAccess.schemaColumn.DataType))
        Assert.Contains("t_schema.height", ex.Message)
    End Sub

    <Fact>
    Public Sub SchemasAreCachedUntilAColumnIsMissingOrTheCacheIsCleared()
        Dim cached As DataTable = db.getCachedSchemaData("t_schema", False)
        ' The cache key ignores case, so both spellings return the very same DataTable object.
        Assert.Same(cached, db.getCachedSchemaData("T_SCHEMA", False))

        db.executeSQL("ALTER TABLE t_schema ADD COLUMN height INT")
        ' The cached copy still has three columns after the ALTER; only the lookup of a column
        ' missing from it refreshes the cache, which is why the next count is four.
        Assert.Equal(3, db.getCachedSchemaData("t_schema", False).Rows.Count)
        Assert.True(db.isDbColumnExists("t_schema", "height"))
        Assert.Equal(4, db.getCachedSchemaData("t_schema", False).Rows.Count)

        cached = db.getCachedSchemaData("t_schema", False)
        db.clearCachedSchemasData()
        Assert.NotSame(cached, db.getCachedSchemaData("t_schema", False))
    End Sub
End Class
