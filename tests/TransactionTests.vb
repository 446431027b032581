Imports SKYPECHATREMOVE.Data
Imports Xunit

Public Class TransactionTests
    Private ReadOnly db As dataAccess = withTable("t_transaction", "name VARCHAR(50)")

    <Fact>
    Public Sub CommitKeepsAndRollbackDropsTheWork()
        ' transInProgres is set by transactionBegin and cleared by either commit or rollback.
        Assert.False(db.transInProgres)
        db.transactionBegin()
        Assert.True(db.transInProgres)
        db.executeSQL("INSERT INTO t_transaction (name) VALUES ('kept')")
        db.transactionCommit()
        Assert.False(db.transInProgres)

        db.transactionBegin()
        ' The insert runs inside the open transaction, so the rollback below discards it and only
        ' 'kept' remains.
        db.updateRecord(-1, "id", "t_transaction", row("name", "dropped"), True)
        db.transactionRollback()
        Assert.False(db.transInProgres)

        Assert.Equal(New Object() {"kept"}, db.getArrayList("SELECT name FROM t_transaction").ToArray())
    End Sub
End Class
