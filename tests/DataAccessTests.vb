Imports SKYPECHATREMOVE.Data
Imports Xunit

''' <summary>
''' Inserts two rows through updateRecord into a fresh t_access table and reads the second back
''' through a named parameter; because id is serial, the second id is one above the first.
''' </summary>
Public Class DataAccessTests
    <Fact>
    Public Sub UpdateRecordInsertsRowsAndGetDataTableReadsOneBack()
        Dim db As dataAccess = withTable("t_access", "name VARCHAR(50), age INT")
        Dim first As Long = db.updateRecord(-1, "id", "t_access", row("name", "Ada", "age", 36), True)
        Dim second As Long = db.updateRecord(-1, "id", "t_access", row("name", "Alan", "age", 41), True)
        Assert.Equal(first + 1, second)

        Dim p As String = functions.getParameterName("id")
        Dim table As DataTable = db.getDataTable("SELECT name, age FROM t_access WHERE id = " & p, "", row(p, second))
        Assert.Equal(1, table.Rows.Count)
        Assert.Equal("Alan", table.Rows(0)("name"))
        Assert.Equal(41, table.Rows(0)("age"))
    End Sub
End Class
