Imports SKYPECHATREMOVE.Data
Imports Xunit

Public Class TreeTests
    Private ReadOnly db As dataAccess = withTable("t_tree", "parent INT")

    Public Sub New()
        ' These rows get ids 1 to 4 with parents 0, 1, 2 and 1, so row 1 is the root, row 3 sits
        ' under 2 and 1, and row 4 sits under 1.
        db.executeSQL("INSERT INTO t_tree (parent) VALUES (0), (1), (2), (1)")
    End Sub

    <Fact>
    Public Sub ParentsAreFoundUpToTheRoot()
        ' The list starts with the given id and climbs one parent per step, as Long values, until
        ' a parent of 0 matches no row.
        Assert.Equal(New Object() {3L, 2L, 1L}, db.findParents(3, "t_tree", "id", "parent").ToArray())
        Assert.Equal(New Object() {4L, 1L}, db.findParents(4, "t_tree", "id", "parent").ToArray())
        ' The filter hides row 2, so 2 is listed as the parent of 3, but the walk stops there
        ' because row 2 cannot be read.
        Assert.Equal(New Object() {3L, 2L}, db.findParents(3, "t_tree", "id", "parent", "id <> 2").ToArray())
    End Sub

    <Fact>
    Public Sub ACachedTreeIsNotReadAgain()
        Assert.Equal(3, db.findParents(3, "t_tree", "id", "parent", cache:=True).Count)
        db.executeSQL("UPDATE t_tree SET parent = 0 WHERE id = 3")
        ' With cache:=True the tree read on the first call is reused, so the UPDATE is not seen.
        Assert.Equal(3, db.findParents(3, "t_tree", "id", "parent", cache:=True).Count)
        ' Without the cache the table is read again, and row 3 now has parent 0, leaving only
        ' itself.
        Assert.Equal(1, db.findParents(3, "t_tree", "id", "parent").Count)
    End Sub
End Class
