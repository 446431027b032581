Imports SKYPECHATREMOVE.Data
Imports Xunit

Public Class StatementTests
    Private ReadOnly db As dataAccess = withTable("t_statement", "name VARCHAR(50)")

    Private Function names() As ArrayList
        Return db.getArrayList("SELECT name FROM t_statement ORDER BY id")
    End Function

    <Fact>
    Public Sub StatementsAndScalarsRun()
        Dim p As String = functions.getParameterName("name")
        db.executeSQL("INSERT INTO t_statement (name) VALUES (" & p & ")", row(p, "Ada"))
        Assert.Equal("Ada", db.executeScalar("SELECT name FROM t_statement WHERE name = " & p, row(p, "Ada")))
        ' These helpers take only the client rather than db, yet the count of 2 shows both inserts
        ' landed in the same table.
        functions.executeSQLAsNewInstance("INSERT INTO t_statement (name) VALUES ('Alan')", db.client)
        Assert.Equal(2L, CLng(functions.executeScalarAsNewInstance("SELECT count(*) FROM t_statement", db.client)))
    End Sub

    <Fact>
    Public Sub ABatchIsSplitOnGo()
        Dim go As String = db.getSqlStatementDelimiter
        ' The pieces come back trimmed: a bare delimiter, " GO" before a line break and ";GO" all
        ' split, and the semicolon before GO is dropped, giving "c" rather than "c;".
        Assert.Equal({"a", "b", "c", "d"}, db.getSqlSatements("a" & go & "b GO" & vbCrLf & "c;GO" & vbCrLf & "d"))
        ' A GO inside a quoted literal does not split the text, and the trailing GO leaves just
        ' one statement.
        Assert.Single(db.getSqlSatements("SELECT 'GO' GO"))

        Dim batch As String = String.Join(go, "INSERT INTO t_statement (name) VALUES ('a')", "INSERT INTO missing VALUES (1)", "", "INSERT INTO t_statement (name) VALUES ('b')")
        ' With False the failing insert and the empty piece are passed over and the remaining
        ' inserts still run, giving rows a and b.
        db.executeSQL(batch, False)
        Assert.Equal(New Object() {"a", "b"}, names().ToArray())

        ' With True the error is thrown at the second statement, after the first insert has
        ' already run, so a third row 'a' appears and no second 'b'.
        Assert.ThrowsAny(Of Exception)(Sub() db.executeSQL(batch, True))
        Assert.Equal(New Object() {"a", "b", "a"}, names().ToArray())
    End Sub

    <Fact>
    Public Sub ListsAreReadFromQueriesAndTables()
        db.executeSQL("INSERT INTO t_statement (name) VALUES ('Ada'), ('Alan'), ('Ada')")
        ' Column one becomes the key and column two the value; for the duplicate name 'Ada' the
        ' entry keeps id 1, so two keys remain for three rows.
        Dim byName As Hashtable = db.getHashTable("SELECT name, id FROM t_statement ORDER BY id")
        Assert.Equal(2, byName.Count)
        Assert.Equal(1, byName("Ada"))

        ' The table overload takes key column, value column and a filter; the two 'Ada' rows give
        ' keys 1 and 3.
        Dim byId As Hashtable = db.getHashTable("t_statement", "id", "name", "name = 'Ada'")
        Assert.Equal({1, 3}, byId.Keys.Cast(Of Integer).OrderBy(Function(k) k))
        ' A filter of only whitespace acts as no filter, so all three rows are returned.
        Assert.Equal(3, db.getHashTable("t_statement", "id", "name", " ").Count)

        Assert.Equal(New Object() {"Ada", "Alan", "Ada"}, names().ToArray())
    End Sub
End Class
