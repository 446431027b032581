Imports SKYPECHATREMOVE.Data
Imports Xunit

''' <summary>
''' Changes settings on the client's sqlDialect and checks what dataAccess does with them: the
''' database name query, the engine culture, the record-doubling template and a statement hook. The
''' field initializer gives each test a fresh t_dialect table.
''' </summary>
Public Class DialectTests
    Private ReadOnly db As dataAccess = withTable("t_dialect", "name VARCHAR(50)")

    <Fact>
    Public Sub TheDatabaseNameComesFromTheDialectsQuery()
        db.client.sqlDialect.getDbNameSelectSQL = ""
        Assert.Equal("", db.getDatabaseName())
        db.client.sqlDialect.getDbNameSelectSQL = "SELECT current_database()"
        Assert.Equal("backend", db.getDatabaseName())
    End Sub

    <Fact>
    Public Sub TheEngineCultureSetsItsLanguageID()
        db.client.sqlDialect.dbEngineTwoLetterISOCultureName = "it-IT"
        Assert.Equal(New Globalization.CultureInfo("it-IT").LCID, db.client.sqlDialect.databaseLanguageLCID)
    End Sub

    <Fact>
    Public Sub RecordsAreDoubledUntilThereAreEnough()
        db.executeSQL("INSERT INTO t_dialect (name) VALUES ('a')")
        ' {0} is the table, {1} a new table the template creates and {2} the column list; starting
        ' from one row, the count doubles to 2, 4 and 8 and stops at 8, the first count not below
        ' 5.
        db.client.sqlDialect.doubleRecordSqlsTemplate = "CREATE TABLE {1} AS SELECT {2} FROM {0};INSERT INTO {0}({2}) SELECT {2} FROM {1}"
        db.multiplyRecords(5, "t_dialect", "name")
        Assert.Equal(8L, CLng(db.executeScalar("SELECT count(*) FROM t_dialect")))
    End Sub

    <Fact>
    Public Sub TheStatementHookRewritesEveryStatement()
        ' The ByRef handler rewrites every statement before it runs, so {people} works as a table
        ' name in all three calls.
        AddHandler db.client.sqlDialect.prepareSqlStatementEvent, Sub(ByRef sql As String) sql = sql.Replace("{people}", "t_dialect")
        db.executeSQL("INSERT INTO {people} (name) VALUES ('a')")
        db.updateRecord(-1, "id", "{people}", row("name", "b"))
        Assert.Equal(New Object() {"a", "b"}, db.getArrayList("SELECT name FROM {people} ORDER BY id").ToArray())
    End Sub
End Class
