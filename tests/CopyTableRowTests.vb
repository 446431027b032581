Imports SKYPECHATREMOVE.Data
Imports Xunit

''' <summary>
''' Checks that copyTableRow inserts a duplicate of one row under a new id with only the given
''' columns overridden, leaving the source row unchanged. It also checks that copyTableRow throws
''' without inserting when the source id is absent.
''' </summary>
Public Class CopyTableRowTests
    <Fact>
    Public Sub CopiesTheRowWithTheNewValuesUnderANewId()
        Dim db As dataAccess = withTable("t_copy", "name VARCHAR(50), age INT")
        Dim original As Long = db.updateRecord(-1, "id", "t_copy", row("name", "Ada", "age", 36), True)

        ' The key AGE still sets the age column to 37, so override names match without regard to
        ' case.
        Dim copy As Long = db.copyTableRow("t_copy", original, "id", row("AGE", 37))

        Assert.NotEqual(original, copy)
        Assert.Equal(New Object() {"Ada", 37}, db.getRowValues("t_copy", copy, "name, age").ToArray())
        Assert.Equal(New Object() {"Ada", 36}, db.getRowValues("t_copy", original, "name, age").ToArray())
    End Sub

    <Fact>
    Public Sub AMissingRowIsAnErrorAndInsertsNothing()
        Dim db As dataAccess = withTable("t_copy", "name VARCHAR(50)")
        Dim ex As Exception = Assert.Throws(Of Exception)(Sub() db.copyTableRow("t_copy", 99, "id"))
        Assert.StartsWith("Lanranex dataAccess.copyTableRow error", ex.Message)
        Assert.Equal(0L, CLng(db.executeScalar("SELECT count(*) FROM t_copy")))
    End Sub
End Class
