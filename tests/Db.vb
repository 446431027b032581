Imports SKYPECHATREMOVE.Data
Imports Xunit

' The test classes share one PostgreSQL database, each with tables of its own.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Db
    ' The connection string comes from the BACKEND_CONNECTION setting, as in the example.
    Public Function connectionString() As String
        Dim setting As String = Environment.GetEnvironmentVariable("BACKEND_CONNECTION")
        If String.IsNullOrEmpty(setting) Then
            Return "Driver={PostgreSQL Unicode};Server=localhost;Port=5432;Database=backend;Uid=backend;Pwd=backend"
        End If
        Return setting
    End Function

    ' A dataAccess over ODBC on a freshly created table "name (id serial primary key, columns)".
    Public Function withTable(ByVal name As String, ByVal columns As String) As dataAccess
        Dim db As New dataAccess(client.getOdbc(connectionString()))
        db.executeSQL("DROP TABLE IF EXISTS " & name)
        db.executeSQL("CREATE TABLE " & name & " (id SERIAL PRIMARY KEY, " & columns & ")")
        Return db
    End Function

    Public Function row(ByVal ParamArray pairs() As Object) As Hashtable
        Dim values As New Hashtable
        For i As Integer = 0 To pairs.Length - 1 Step 2
            values(pairs(i)) = pairs(i + 1)
        Next
        Return values
    End Function
End Module
