Imports SKYPECHATREMOVE.Data

' Opens the database named by the BACKEND_CONNECTION environment variable, creates a table,
' inserts two rows, prints their new ids, then reads one row back with a parameter.
Module Program
    ''' <summary>
    ''' Falls back to a local PostgreSQL ODBC string when the variable is unset or empty, and drops
    ''' and recreates example_person first so each run starts from an empty table with fresh serial
    ''' ids.
    ''' </summary>
    Sub Main()
        Dim connectionString As String = Environment.GetEnvironmentVariable("BACKEND_CONNECTION")
        If String.IsNullOrEmpty(connectionString) Then
            connectionString = "Driver={PostgreSQL Unicode};Server=localhost;Port=5432;Database=backend;Uid=backend;Pwd=backend"
        End If
        Dim db As New dataAccess(client.getOdbc(connectionString))
        db.executeSQL("DROP TABLE IF EXISTS example_person")
        db.executeSQL("CREATE TABLE example_person (id SERIAL PRIMARY KEY, name VARCHAR(50), age INT)")

        ' An id of -1 with True as the last argument makes updateRecord insert a row and return
        ' its generated id.
        Dim firstId As Long = db.updateRecord(-1, "id", "example_person", New Hashtable From {{"name", "Ada"}, {"age", 36}}, True)
        Dim secondId As Long = db.updateRecord(-1, "id", "example_person", New Hashtable From {{"name", "Alan"}, {"age", 41}}, True)
        Console.WriteLine("new ids: {0}, {1}", firstId, secondId)

        Dim idParameter As String = functions.getParameterName("id")
        ' The name from getParameterName appears both in the SQL text and as the Hashtable key,
        ' and the two must match for secondId to be bound.
        Dim table As DataTable = db.getDataTable("SELECT id, name, age FROM example_person WHERE id = " & idParameter, "person", New Hashtable From {{idParameter, secondId}})
        For Each row As DataRow In table.Rows
            Console.WriteLine("read back: id={0} name={1} age={2}", row("id"), row("name"), row("age"))
        Next
        db.close()
    End Sub
End Module
