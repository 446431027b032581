Imports SKYPECHATREMOVE.Data
Imports Xunit

Public Class UpdateRecordTests
    Private ReadOnly db As dataAccess = withTable("t_update", "name VARCHAR(50), age INT")

    Private Function values(ByVal id As Long) As Object()
        Return db.getRowValues("t_update", id, "name, age").ToArray()
    End Function

    <Fact>
    Public Sub EveryOverloadInsertsAndUpdates()
        ' An id of -1 inserts a row, and True asks for the new identity to be returned.
        Dim ada As Long = db.updateRecord(-1, "id", "t_update", row("name", "Ada", "age", 36), True)
        ' Only the named column changes, and its name is matched regardless of case, so the name
        ' 'Ada' stays.
        db.updateRecord(ada, "id", "t_update", row("AGE", 37))
        Assert.Equal(New Object() {"Ada", 37}, values(ada))

        ' In the array overload, ids and hashtables pair up by index, and the returned array holds
        ' the resulting ids.
        Dim ids As Long() = db.updateRecord(New Long() {-1}, "id", "t_update", New Hashtable() {row("name", "Alan")}, True)
        db.updateRecord(New Long() {ada, ids(0)}, "id", "t_update", New Hashtable() {row("age", 1), row("age", 2)})
        Assert.Equal(New Object() {"Ada", 1}, values(ada))
        Assert.Equal(New Object() {"Alan", 2}, values(ids(0)))

        ' The ArrayList overload behaves the same way and returns an ArrayList of ids.
        Dim list As ArrayList = db.updateRecord(New ArrayList From {-1}, "id", "t_update", New ArrayList From {row("name", "Grace")}, True)
        db.updateRecord(New ArrayList From {list(0)}, "id", "t_update", New ArrayList From {row("age", 85)})
        Assert.Equal(New Object() {"Grace", 85}, values(list(0)))

        ' Without True the insert still happens, bringing the total to four rows.
        db.updateRecord(-1, "id", "t_update", row("name", "no id wanted"))
        Assert.Equal(4L, CLng(db.executeScalar("SELECT count(*) FROM t_update")))
    End Sub

    <Fact>
    Public Sub NothingIsStoredAsNull()
        Dim id As Long = db.updateRecord(-1, "id", "t_update", row("name", "Ada", "age", 36), True)
        ' A value of Nothing is written as a database NULL.
        db.updateRecord(id, "id", "t_update", row("age", Nothing))
        Assert.Equal(New Object() {"Ada", DBNull.Value}, values(id))
    End Sub

    <Fact>
    Public Sub TheDataAdapterInsertsAndUpdatesToo()
        ' alternativeUpdate sends the writes through a data adapter; the consecutive ids below
        ' show inserts still return identities.
        db.alternativeUpdate = True
        Dim ada As Long = db.updateRecord(-1, "id", "t_update", row("name", "Ada", "age", 36), True)
        Dim alan As Long = db.updateRecord(-1, "id", "t_update", row("name", "Alan", "age", 41), True)
        Assert.Equal(ada + 1, alan)
        ' Each row receives only its own hashtable's columns, so Alan keeps age 41 while his name
        ' changes.
        db.updateRecord(New Long() {ada, alan}, "id", "t_update", New Hashtable() {row("age", 1), row("name", "Turing")})
        Assert.Equal(New Object() {"Ada", 1}, values(ada))
        Assert.Equal(New Object() {"Turing", 41}, values(alan))
    End Sub

    <Fact>
    Public Sub TheDataAdapterRollsBackWhenTheRowsCannotBeRead()
        db.alternativeUpdate = True
        ' The unknown column makes the adapter path throw, and transInProgres being false
        ' afterwards shows its transaction was ended.
        Assert.Throws(Of Exception)(Function() db.updateRecord(-1, "id", "t_update", row("height", 1), True))
        Assert.False(db.transInProgres)
    End Sub

    <Fact>
    Public Sub MistakesAreRefused()
        ' One value set for two ids is refused because the counts must match.
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() db.updateRecord(New ArrayList From {1, 2}, "id", "t_update", New ArrayList From {row("age", 1)}))
        Assert.Contains("Length of ids array", ex.Message)
        ' Only one -1 insert is allowed per call.
        ex = Assert.Throws(Of Exception)(Sub() db.updateRecord(New Long() {-1, -1}, "id", "t_update", New Hashtable() {row("age", 1), row("age", 2)}, True))
        Assert.Contains("can't insert more then one record", ex.Message)
        ' The count of zero shows neither refused call wrote anything.
        Assert.Equal(0L, CLng(db.executeScalar("SELECT count(*) FROM t_update")))
    End Sub
End Class
