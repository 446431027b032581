Imports Npgsql
Imports SKYPECHATREMOVE.Data
Imports Xunit

''' <summary>
''' Checks how client chooses a provider and SQL dialect from a factory call, a simpleClientType or
''' an ODBC driver name, and what follows for parameter style, paging and identity lookup. It also
''' covers copies from getNewInstance, connection strings stored by hash, and a client built from
''' Npgsql's ADO.NET types and run through dataAccess.
''' </summary>
Public Class ClientTests
    <Fact>
    Public Sub CreatesTheNamedProvidersWithTheirDialects()
        Dim msSql As client = client.getMsSql("Server=localhost;Database=backend")
        Assert.Equal(client.clientType.sql, msSql.currentClienType)
        Assert.Equal(sqlDialect.types.msSQL, msSql.sqlDialect.type)
        Assert.Equal(client.simpleClientType.sqlserverPre2005, msSql.getSimpleClientType)
        Assert.True(msSql.isNamedParameter)

        Dim msSql2005 As client = client.getClient(client.simpleClientType.sqlServer2005, "Server=localhost;Database=backend")
        Assert.Equal(client.simpleClientType.sqlServer2005, msSql2005.getSimpleClientType)
        Assert.Equal(sqlDialect.limitModes.row_number, msSql2005.sqlDialect.limitMode)

        Dim oracle As client = client.getClient(client.simpleClientType.oracle, "Data Source=backend")
        Assert.Equal(client.simpleClientType.oracle, oracle.getSimpleClientType)
        Assert.Equal(":{0}", oracle.sqlDialect.parameterQueryFormat)

        Dim odbc As client = client.getClient(client.simpleClientType.odbc, connectionString())
        Assert.Equal(client.simpleClientType.odbc, odbc.getSimpleClientType)
        Assert.False(odbc.isNamedParameter)
    End Sub

    <Fact>
    Public Sub ASqlServerClientWhoseVersionCannotBeReadIsPre2005()
        ' Port 1 with a one-second timeout leaves the server version unreadable, and the client
        ' then reports sqlserverPre2005 instead of failing.
        Dim msSql As client = client.getClient(client.simpleClientType.sqlServer, "Server=127.0.0.1,1;Database=backend;Connect Timeout=1")
        Assert.Equal(client.simpleClientType.sqlserverPre2005, msSql.getSimpleClientType)
    End Sub

    <Fact>
    Public Sub OdbcDriverNamesSelectTheDialect()
        Assert.Equal(sqlDialect.types.msSQL, client.getOdbc("Driver={SQL Server};Server=localhost").sqlDialect.type)
        Assert.Equal(sqlDialect.types.oracle, client.getOdbc("Driver={Microsoft ODBC for Oracle};Server=x").sqlDialect.type)
        Dim postgres As client = client.getOdbc(connectionString())
        ' A PostgreSQL driver name matches no known dialect, so the type stays undefined and the
        ' identity query falls back to the highest value of column {1} in table {0}.
        Assert.Equal(sqlDialect.types.undefined, postgres.sqlDialect.type)
        Assert.Equal(" select max({1}) from {0}", postgres.sqlDialect.getIdentitySelectSQL)
    End Sub

    <Fact>
    Public Sub ARejectedConnectionStringStaysOutOfTheError()
        ' A malformed string makes getOdbc throw with a message that leaves out the password text.
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() client.getOdbc("Driver={PostgreSQL Unicode};Pwd=secret;broken"))
        Assert.Contains("cannot accept connection string", ex.Message)
        Assert.DoesNotContain("secret", ex.Message)
    End Sub

    <Fact>
    Public Sub ANewInstanceHasItsOwnConnectionAndTheSameDialect()
        Dim original As client = client.getOdbc(connectionString())
        Dim copy As client = original.getNewInstance()
        ' The copy gets its own connection object on the same string but shares the dialect
        ' instance, so handlers added to that dialect act on both clients.
        Assert.NotSame(original.genericConnection, copy.genericConnection)
        Assert.Same(original.sqlDialect, copy.sqlDialect)
        Assert.Equal(connectionString(), copy.genericConnection.ConnectionString)
    End Sub

    <Fact>
    Public Sub ConnectionStringsAreKeptEncryptedByTheirHash()
        Dim text As String = connectionString() & ";ApplicationName=stored"
        client.getOdbc(text)
        ' getOdbc stores the string under the text of its String.GetHashCode; an unknown hash
        ' gives an empty string rather than an error.
        Assert.Equal(text, client.getSoredConnectionString(text.GetHashCode.ToString))
        Assert.Equal("", client.getSoredConnectionString("no such hash"))
    End Sub

    <Fact>
    Public Sub AnyProviderRunsByItsTypesWithNamedParameters()
        Dim npgsql As New client("Host=localhost;Port=5432;Database=backend;Username=backend;Password=backend",
            GetType(NpgsqlConnection), GetType(NpgsqlCommand), GetType(NpgsqlDataAdapter), GetType(NpgsqlCommandBuilder))
        Assert.Equal(client.clientType.generic, npgsql.currentClienType)
        ' A generic client needs the @ prefix set here so that the parameter names spliced into
        ' the SQL match Npgsql's placeholders.
        npgsql.sqlDialect.parameterQueryFormat = "@{0}"
        Dim db As New dataAccess(npgsql)
        Dim p As String = functions.getParameterName("n")
        Dim table As DataTable = db.getDataTable("SELECT " & p & " + 1 AS n, " & p & " * 2 AS twice", "", row(p, 20))
        Assert.Equal(21, table.Rows(0)("n"))
        Assert.Equal(40, table.Rows(0)("twice"))
    End Sub
End Class
