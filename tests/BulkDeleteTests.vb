Imports SKYPECHATREMOVE.Data
Imports Xunit

''' <summary>
''' Checks bulkDelete on t_bulk, which the field initializer recreates and the constructor fills
''' with eight rows before each test. bulkDelete returns Nothing on success, a message when the
''' record limit stops it, and error text in place of an exception; ids() reads the remaining ids in
''' order.
''' </summary>
Public Class BulkDeleteTests
    Private ReadOnly db As dataAccess = withTable("t_bulk", "name VARCHAR(50)")

    Public Sub New()
        db.executeSQL("INSERT INTO t_bulk (name) SELECT 'n' || i FROM generate_series(1, 8) AS i")
    End Sub

    Private Function ids() As Object()
        Return db.getArrayList("SELECT id FROM t_bulk ORDER BY id").ToArray()
    End Function

    <Fact>
    Public Sub DeletesTheGivenIds()
        Assert.Null(db.bulkDelete("t_bulk", "id", New ArrayList From {1, 3, 8}))
        Assert.Equal(New Object() {2, 4, 5, 6, 7}, ids())
    End Sub

    <Fact>
    Public Sub StopsAtTheRecordLimit()
        Dim message As String = db.bulkDelete("t_bulk", "id", New Long() {1, 2, 3, 4, 5}, 3)
        Assert.Equal("BulkDelete stops at delete record limit: 3." & vbCrLf, message)
        Assert.Equal(New Object() {4, 5, 6, 7, 8}, ids())
    End Sub

    <Fact>
    Public Sub DeletesInBatchesUpToTheLimit()
        Dim statements As Integer = 0
        AddHandler db.client.sqlDialect.prepareSqlStatementEvent, Sub(ByRef sql As String) If sql.StartsWith("delete") Then statements += 1
        ' Six ids with a limit of 5 and 3 per statement give two deletes, first ids 1 to 3 and
        ' then 4 and 5, which the hook counts; id 6 survives.
        Dim message As String = db.bulkDelete("t_bulk", "id", New Long() {1, 2, 3, 4, 5, 6}, 5, 3)
        Assert.Equal("BulkDelete stops at delete record limit: 5." & vbCrLf, message)
        Assert.Equal(2, statements)
        Assert.Equal(New Object() {6, 7, 8}, ids())
    End Sub

    <Fact>
    Public Sub ErrorsAreReturnedAsText()
        Assert.StartsWith("BulkDelete error description: ", db.bulkDelete("t_missing", "id", New Long() {1}))
    End Sub
End Class
