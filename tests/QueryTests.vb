Imports SKYPECHATREMOVE.Data
Imports Xunit

''' <summary>
''' Runs dataAccess reads against t_query, which the constructor rebuilds with Ada, Alan and Grace
''' as ids 1 to 3. Each query puts the parameter name p in its SQL and also uses it as the key in
''' the row Hashtable.
''' </summary>
Public Class QueryTests
    Private ReadOnly db As dataAccess
    Private ReadOnly p As String = functions.getParameterName("name")

    Public Sub New()
        db = withTable("t_query", "name VARCHAR(50), age INT")
        db.executeSQL("INSERT INTO t_query (name, age) VALUES ('Ada', 36), ('Alan', 41), ('Grace', 85)")
    End Sub

    <Fact>
    Public Sub TablesAreAddedToDataSets()
        Dim own As New DataSet
        ' The sort argument shows through the DataSet's default view, where name DESC puts Grace
        ' first.
        db.addTableToDataSet(own, "SELECT name FROM t_query WHERE name <> " & p, "people", "name DESC", row(p, "Ada"))
        Assert.Equal("Grace", own.DefaultViewManager.CreateDataView(own.Tables("people"))(0)("name"))

        ' With no DataSet given, the table goes into db.defaultDataset, which is then returned.
        Dim ds As DataSet = db.addTableToDataSet("SELECT name FROM t_query WHERE name = " & p, "one", row(p, "Alan"))
        Assert.Same(db.defaultDataset, ds)
        Assert.Equal("Alan", ds.Tables("one").Rows(0)("name"))

        ds = db.getNewDataSetWithTable("SELECT count(*) FROM t_query", "count")
        Assert.Equal(1, ds.Tables.Count)
        Assert.Equal(3L, CLng(ds.Tables("count").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub RowsAndRowValuesAreRead()
        Assert.Equal(3, db.getRows("SELECT * FROM t_query").Count)
        ' getRow takes a zero-based row index, so 2 is Grace, and 3 is past the end and gives
        ' Nothing.
        Assert.Equal("Grace", db.getRow("SELECT name FROM t_query ORDER BY id", 2)("name"))
        Assert.Null(db.getRow("SELECT name FROM t_query", 3))
        ' Given a table, an id and a column list, getRowValues reads that row; given a query that
        ' matches nothing, it returns an empty list.
        Assert.Equal(New Object() {"Alan", 41}, db.getRowValues("t_query", 2, "name, age").ToArray())
        Assert.Empty(db.getRowValues("SELECT * FROM t_query WHERE id = 99"))
        ' A thousand getRow calls in a row must leave the client able to read again.
        For i As Integer = 1 To 1000
            db.getRow("SELECT 1")
        Next
        Assert.Equal("Ada", db.getRow("SELECT name FROM t_query ORDER BY id")("name"))
    End Sub

    <Fact>
    Public Sub ADataReaderIsLeftOnTheClient()
        ' The reader stays open on db.client for the caller to read and then close through
        ' DataReader_Close.
        db.setDataReader("SELECT name FROM t_query WHERE age > " & p, row(p, 40))
        Dim reader As IDataReader = db.client.genericDataReader
        Dim names As New List(Of String)
        While reader.Read()
            names.Add(reader.GetString(0))
        End While
        db.client.DataReader_Close()
        Assert.Equal({"Alan", "Grace"}, names.OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub NewInstancesFillTablesWithoutTouchingTheCaller()
        Dim table As DataTable = functions.getDataTableAsNewInstance("SELECT name FROM t_query WHERE name = " & p, db.client, "t", row(p, "Ada"))
        Assert.Equal("Ada", table.Rows(0)("name"))

        Dim ds As New DataSet
        ds.Tables.Add("people")
        functions.addTableToDataSetAsNewInstance(ds, "SELECT name FROM t_query", "people", db.client, "name DESC")
        Assert.Equal(3, ds.Tables("people").Rows.Count)
        Assert.Equal("Grace", ds.DefaultViewManager.CreateDataView(ds.Tables("people"))(0)("name"))
    End Sub

    <Fact>
    Public Sub PositionalParametersFollowTheirPlaceInTheText()
        ' "nameX" contains "name", and "name" is used twice: each use is bound in order.
        Dim px As String = functions.getParameterName("nameX")
        Dim sql As String = "SELECT " & p & " || '-' || " & px & " || '-' || " & p
        Assert.Equal("Ada-36-Ada", db.executeScalar(sql, row(p, "Ada", px, 36)))
    End Sub

    <Fact>
    Public Sub ADbNullParameterIsWrittenAsNull()
        ' DBNull.Value is bound as SQL NULL, so coalesce falls through to 'none'.
        Assert.Equal("none", db.executeScalar("SELECT coalesce(" & p & ", 'none')", row(p, DBNull.Value)))
    End Sub
End Class
