' Wraps one ADO.NET provider's connection, command, data adapter, command builder, data reader and
' transaction in a single object whose members dispatch on a client type fixed once, from the
' connection type, in the constructor. For each component the class keeps a typed field per known
' provider plus an Object field for any other provider, and the generic* properties route reads
' and writes to whichever field matches the current client type, using late binding in the Object
' case. The constructor must set the client type before it creates the components, and the
' connectionString property pushes the stored string into the live connection. Many getters
' re-apply that string and re-attach the command to the connection before use, swallowing any
' errors from those steps. Shared factory methods build clients for ODBC, SQL Server and Oracle,
' and a process-wide table keeps each connection string passed to a constructor, in encrypted
' form.
Imports System.Data.SqlClient


Imports System.Data.OracleClient

Imports System.Data.OleDb

Imports System.Data.Odbc


Namespace Data
Public Class client
#Region "declarations"
    ''' <summary>
    ''' Selects which group of fields every dispatching member uses. The generic value (0) covers
    ''' any connection type that is not exactly one of the four listed, and those objects are
    ''' reached only through late-bound calls on Object fields.
    ''' </summary>
    Public Enum clientType
        odbc = 1
        oleDb = 2

        sql = 3

        oracle = 4

        generic = 0
    End Enum
    ''' <summary>
    ''' These four Type fields are kept so that getNewInstance and getNewCommandBuilder can create
    ''' further instances with Activator.CreateInstance, which needs each type to have a public
    ''' parameterless constructor.
    ''' </summary>
    Public connectionType As Type
    Public commandBuilderType As Type
    Public commandType As Type
    Public dataAdapterType As Type

    ''' <summary>
    ''' Assigned only in the constructor, from getClientType. Because getClientType returns only
    ''' enum members, each Select Case below matches exactly one branch, and the fallback Return
    ''' after it is not reached.
    ''' </summary>
    Private _clientType As clientType

    Public ReadOnly Property currentClienType() As clientType
        Get
            Return _clientType
        End Get
    End Property

#End Region

#Region "transaction"
    ''' <summary>
    ''' The transactions are public fields, so callers may store a typed transaction directly;
    ''' genericTransaction reads and writes the same field for the matching provider.
    ''' </summary>
    Public odbcTransaction As System.Data.Odbc.OdbcTransaction
    Public oracleTransaction As System.Data.OracleClient.OracleTransaction

    Public sqlTransaction As System.Data.SqlClient.SqlTransaction

    Public oledbTransaction As System.Data.OleDb.OleDbTransaction

    Private _genericTransaction As Object

    ''' <summary>
    ''' Routes to the field chosen by _clientType. The typed branches convert the Object value
    ''' implicitly, so assigning another provider's transaction fails at run time with a cast error,
    ''' while the generic branch accepts any object.
    ''' </summary>
    Public Property genericTransaction() As Object
        Get
            Select Case _clientType
                Case clientType.generic
                    Return _genericTransaction
                Case clientType.odbc
                    Return Me.odbcTransaction
                Case clientType.oleDb
                    Return Me.oledbTransaction
                Case clientType.oracle
                    Return Me.oracleTransaction
                Case clientType.sql
                    Return Me.sqlTransaction
            End Select
            Return Nothing
        End Get
        Set(ByVal value As Object)
            Select Case _clientType
                Case clientType.generic
                    _genericTransaction = value
                Case clientType.odbc
                    Me.odbcTransaction = value
                Case clientType.oleDb
                    Me.oledbTransaction = value
                Case clientType.oracle
                    Me.oracleTransaction = value
                Case clientType.sql
                    Me.sqlTransaction = value

            End Select
        End Set
    End Property

    ''' <summary>
    ''' Commits only when the current provider holds a transaction; with none the call does nothing
    ''' rather than throwing. The field is not cleared afterwards, so the finished transaction
    ''' object stays reachable until it is replaced or setToNothing runs.
    ''' </summary>
    Public Sub transaction_Commit()
        Select Case _clientType
            Case clientType.generic
                If Not IsNothing(genericTransaction) Then
                    genericTransaction.Commit()

                End If
            Case clientType.odbc
                If Not IsNothing(odbcTransaction) Then
                    odbcTransaction.Commit()

                End If
            Case clientType.oleDb
                If Not IsNothing(oledbTransaction) Then
                    oledbTransaction.Commit()

                End If
            Case clientType.oracle
                If Not IsNothing(oracleTransaction) Then
                    oracleTransaction.Commit()

                End If
            Case clientType.sql
                If Not IsNothing(sqlTransaction) Then
                    sqlTransaction.Commit()

                End If


        End Select

    End Sub

    ''' <summary>
    ''' Mirrors transaction_Commit: does nothing when no transaction is held for the current
    ''' provider, and leaves the field set after the rollback.
    ''' </summary>
    Public Sub transaction_Rollback()
        Select Case _clientType
            Case clientType.generic
                If Not IsNothing(genericTransaction) Then
                    genericTransaction.Rollback()

                End If
            Case clientType.odbc
                If Not IsNothing(odbcTransaction) Then
                    odbcTransaction.Rollback()

                End If
            Case clientType.oleDb
                If Not IsNothing(oledbTransaction) Then
                    oledbTransaction.Rollback()

                End If
            Case clientType.oracle
                If Not IsNothing(oracleTransaction) Then
                    oracleTransaction.Rollback()

                End If
            Case clientType.sql
                If Not IsNothing(sqlTransaction) Then
                    sqlTransaction.Rollback()

                End If


        End Select

    End Sub

    ''' <summary>
    ''' Returns True only when a transaction exists and its Connection is Nothing, which provider
    ''' transactions typically report once committed or rolled back, so callers can test whether the
    ''' held transaction has ended. With no transaction at all it returns False, the same answer as
    ''' for a live transaction.
    ''' </summary>
    Public Function transactionIsConnectionNothing() As Boolean
        Select Case _clientType
            Case clientType.generic
                If Not IsNothing(genericTransaction) Then
                    Return IsNothing(genericTransaction.Connection)

                End If
            Case clientType.odbc
                If Not IsNothing(odbcTransaction) Then
                    Return IsNothing(odbcTransaction.Connection)

                End If
            Case clientType.oleDb
                If Not IsNothing(oledbTransaction) Then
                    Return IsNothing(oledbTransaction.Connection)

                End If
            Case clientType.oracle
                If Not IsNothing(oracleTransaction) Then
                    Return IsNothing(oracleTransaction.Connection)

                End If
            Case clientType.sql
                If Not IsNothing(sqlTransaction) Then
                    Return IsNothing(sqlTransaction.Connection)

                End If


        End Select
        Return False

    End Function
#End Region

#Region "commandBuilder"
    ''' <summary>
    ''' Unlike the other typed components these fields are private, so the builders are reachable
    ''' only through genericCommandBuilder and the members of this region.
    ''' </summary>
    Private odbcCommandBuilder As System.Data.Odbc.OdbcCommandBuilder

    Private oledbCommandBuilder As System.Data.OleDb.OleDbCommandBuilder

    Private oracleCommandBuilder As System.Data.OracleClient.OracleCommandBuilder

    Private sqlCommandBuilder As System.Data.SqlClient.SqlCommandBuilder

    Private _genericCommandBuilder As Object

    ''' <summary>
    ''' Same routing as genericTransaction: the value goes to, or comes from, the builder field for
    ''' the current client type.
    ''' </summary>
    Public Property genericCommandBuilder() As Object
        Get
            Select Case _clientType
                Case clientType.generic
                    Return _genericCommandBuilder
                Case clientType.odbc
                    Return Me.odbcCommandBuilder
                Case clientType.oleDb
                    Return Me.oledbCommandBuilder
                Case clientType.oracle
                    Return Me.oracleCommandBuilder
                Case clientType.sql
                    Return Me.sqlCommandBuilder

            End Select
            Return Nothing
        End Get
        Set(ByVal value As Object)
            Select Case _clientType
                Case clientType.generic
                    _genericCommandBuilder = value
                Case clientType.odbc
                    Me.odbcCommandBuilder = value
                Case clientType.oleDb
                    Me.oledbCommandBuilder = value
                Case clientType.oracle
                    Me.oracleCommandBuilder = value
                Case clientType.sql
                    Me.sqlCommandBuilder = value
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Creates a fresh builder from commandBuilderType, stores it through genericCommandBuilder,
    ''' then binds it to the current data adapter. An ADO.NET command builder bound to an adapter
    ''' supplies the insert, update and delete commands that DataAdapter_Update depends on, deriving
    ''' them from the adapter's select command.
    ''' </summary>
    Public Sub setNewCommandBuilderAndDataAdapter()
        Me.genericCommandBuilder = Me.getNewCommandBuilder
        Select Case _clientType
            Case clientType.generic
                ' The generic branch sets DataAdapter through a late-bound call on the Object
                ' field, so a builder type without such a property fails only at run time.
                Me._genericCommandBuilder.DataAdapter = Me.genericDataAdapter
            Case clientType.odbc
                Me.odbcCommandBuilder.DataAdapter = Me.genericDataAdapter
            Case clientType.oleDb
                Me.oledbCommandBuilder.DataAdapter = Me.genericDataAdapter
            Case clientType.oracle
                Me.oracleCommandBuilder.DataAdapter = Me.genericDataAdapter
            Case clientType.sql
                Me.sqlCommandBuilder.DataAdapter = Me.genericDataAdapter
        End Select
    End Sub

    ''' <summary>
    ''' Has no null check: a builder must exist for the current client type. close checks for
    ''' Nothing and wraps this call in a Try.
    ''' </summary>
    Public Sub commandBuilder_Dispose()
        Select Case _clientType
            Case clientType.generic
                Me._genericCommandBuilder.Dispose()
            Case clientType.odbc
                Me.odbcCommandBuilder.Dispose()
            Case clientType.oleDb
                Me.oledbCommandBuilder.Dispose()
            Case clientType.oracle
                Me.oracleCommandBuilder.Dispose()
            Case clientType.sql
                Me.sqlCommandBuilder.Dispose()
        End Select
    End Sub
#End Region

#Region "dataadapter"

    ''' <summary>
    ''' Public fields, like the transactions, so callers can set a typed adapter directly;
    ''' genericDataAdapter routes to them.
    ''' </summary>
    Public odbcDataAdapter As System.Data.Odbc.OdbcDataAdapter
    Public oracleDataAdapter As System.Data.OracleClient.OracleDataAdapter
    Public sqlDataAdapter As System.Data.SqlClient.SqlDataAdapter
    Public oledbDataAdapter As System.Data.OleDb.OleDbDataAdapter


    Private _genericDataAdapter As Object

    ''' <summary>
    ''' Same routing pattern as the other generic properties; the constructor fills the field for
    ''' the current client type.
    ''' </summary>
    Public Property genericDataAdapter() As Object
        Get
            Select Case _clientType
                Case clientType.generic
                    Return _genericDataAdapter
                Case clientType.odbc
                    Return Me.odbcDataAdapter
                Case clientType.oleDb
                    Return Me.oledbDataAdapter
                Case clientType.oracle
                    Return Me.oracleDataAdapter
                Case clientType.sql
                    Return Me.sqlDataAdapter
            End Select
            Return Nothing
        End Get
        Set(ByVal value As Object)
            Select Case _clientType
                Case clientType.generic
                    _genericDataAdapter = value
                Case clientType.odbc
                    Me.odbcDataAdapter = value
                Case clientType.oleDb
                    Me.oledbDataAdapter = value
                Case clientType.oracle
                    Me.oracleDataAdapter = value
                Case clientType.sql
                    Me.sqlDataAdapter = value

            End Select
        End Set
    End Property

    ''' <summary>
    ''' Fill runs the adapter's select command and loads the rows into the named table of dataSet;
    ''' an adapter opens and closes a closed connection itself. Requires an adapter whose
    ''' SelectCommand is set, for example through dataAdapter_SelectCommand.
    ''' </summary>
    Public Sub DataAdapter_Fill(ByVal dataSet As DataSet, ByVal tableName As String)
        Select Case _clientType
            Case clientType.generic
                Me._genericDataAdapter.Fill(dataSet, tableName)
            Case clientType.odbc
                Me.odbcDataAdapter.Fill(dataSet, tableName)
            Case clientType.oleDb
                Me.oledbDataAdapter.Fill(dataSet, tableName)
            Case clientType.oracle
                Me.oracleDataAdapter.Fill(dataSet, tableName)
            Case clientType.sql
                Me.sqlDataAdapter.Fill(dataSet, tableName)
        End Select
    End Sub

    ''' <summary>
    ''' Update sends the named table's changed rows back through the adapter's insert, update and
    ''' delete commands, which come from a bound command builder unless set directly (see
    ''' setNewCommandBuilderAndDataAdapter).
    ''' </summary>
    Public Sub DataAdapter_Update(ByVal dataSet As System.Data.DataSet, ByVal tableName As String)
        Select Case _clientType
            Case clientType.generic
                Me._genericDataAdapter.Update(dataSet, tableName)
            Case clientType.odbc
                Me.odbcDataAdapter.Update(dataSet, tableName)
            Case clientType.oleDb
                Me.oledbDataAdapter.Update(dataSet, tableName)
            Case clientType.oracle
                Me.oracleDataAdapter.Update(dataSet, tableName)
            Case clientType.sql
                Me.sqlDataAdapter.Update(dataSet, tableName)
        End Select

    End Sub

    ''' <summary>
    ''' Has no null check; close calls it only when genericDataAdapter is not Nothing.
    ''' </summary>
    Public Sub DataAdapter_Dispose()
        Select Case _clientType
            Case clientType.generic
                Me._genericDataAdapter.Dispose()
            Case clientType.odbc
                Me.odbcDataAdapter.Dispose()
            Case clientType.oleDb
                Me.oledbDataAdapter.Dispose()
            Case clientType.oracle
                Me.oracleDataAdapter.Dispose()
            Case clientType.sql
                Me.sqlDataAdapter.Dispose()
        End Select
    End Sub

    ''' <summary>
    ''' The value is passed as Object, so it must be a command of the current provider's type, such
    ''' as the object from genericCommand, or the typed assignment fails at run time.
    ''' </summary>
    Public Property dataAdapter_SelectCommand() As Object
        Get
            Select Case _clientType
                Case clientType.generic
                    Return Me._genericDataAdapter.SelectCommand
                Case clientType.odbc
                    Return Me.odbcDataAdapter.SelectCommand
                Case clientType.oleDb
                    Return Me.oledbDataAdapter.SelectCommand
                Case clientType.oracle
                    Return Me.oracleDataAdapter.SelectCommand
                Case clientType.sql
                    Return Me.sqlDataAdapter.SelectCommand
            End Select
            Return Nothing
        End Get
        Set(ByVal value As Object)
            Select Case _clientType
                Case clientType.generic
                    Me._genericDataAdapter.SelectCommand = value
                Case clientType.odbc
                    Me.odbcDataAdapter.SelectCommand = value
                Case clientType.oleDb
                    Me.oledbDataAdapter.SelectCommand = value
                Case clientType.oracle
                    Me.oracleDataAdapter.SelectCommand = value
                Case clientType.sql
                    Me.sqlDataAdapter.SelectCommand = value
            End Select
        End Set
    End Property

    ''' <summary>
    ''' The generic branch uses CInt on the late-bound value, and that Integer then converts
    ''' implicitly to the enum return type. The typed branches return the enum directly.
    ''' </summary>
    Public Property dataAdapter_MissingSchemaAction() As System.Data.MissingSchemaAction
        Get
            Select Case _clientType
                Case clientType.generic
                    Return CInt(Me._genericDataAdapter.MissingSchemaAction)
                Case clientType.odbc
                    Return Me.odbcDataAdapter.MissingSchemaAction
                Case clientType.oleDb
                    Return Me.oledbDataAdapter.MissingSchemaAction
                Case clientType.oracle
                    Return Me.oracleDataAdapter.MissingSchemaAction
                Case clientType.sql
                    Return Me.sqlDataAdapter.MissingSchemaAction
            End Select
            Return 0
        End Get
        Set(ByVal value As System.Data.MissingSchemaAction)
            Select Case _clientType
                Case clientType.generic
                    Me._genericDataAdapter.MissingSchemaAction = value
                Case clientType.odbc
                    Me.odbcDataAdapter.MissingSchemaAction = value
                Case clientType.oleDb
                    Me.oledbDataAdapter.MissingSchemaAction = value
                Case clientType.oracle
                    Me.oracleDataAdapter.MissingSchemaAction = value
                Case clientType.sql
                    Me.sqlDataAdapter.MissingSchemaAction = value

            End Select
        End Set
    End Property
#End Region

#Region "datareader"
    ''' <summary>
    ''' Readers are not created by the constructor. Callers store the result of
    ''' Command_ExecuteReader here through genericDataReader so that the DataReader_* members and
    ''' close can reach it.
    ''' </summary>
    Private _genericDataReader As Object

    Public odbcDataReader As System.Data.Odbc.OdbcDataReader
    Public oracleDataReader As System.Data.OracleClient.OracleDataReader
    Public sqlDataReader As System.Data.SqlClient.SqlDataReader
    Public oledbDataReader As System.Data.OleDb.OleDbDataReader
    ''' <summary>
    ''' Same routing as the other generic properties; the setter's typed branches cast the Object
    ''' value to the provider's reader type.
    ''' </summary>
    Public Property genericDataReader() As Object
        Get
            Select Case _clientType
                Case clientType.generic
                    Return Me._genericDataReader
                Case clientType.odbc
                    Return Me.odbcDataReader
                Case clientType.oleDb
                    Return Me.oledbDataReader
                Case clientType.oracle
                    Return Me.oracleDataReader
                Case clientType.sql
                    Return Me.sqlDataReader
            End Select
            Return Nothing
        End Get
        Set(ByVal value As Object)
            Select Case _clientType
                Case clientType.generic
                    Me._genericDataReader = value
                Case clientType.odbc
                    Me.odbcDataReader = value
                Case clientType.oleDb
                    Me.oledbDataReader = value
                Case clientType.oracle
                    Me.oracleDataReader = value
                Case clientType.sql
                    Me.sqlDataReader = value
            End Select
        End Set
    End Property

    ''' <summary>
    ''' Has no null check: a reader must have been stored for the current client type.
    ''' </summary>
    Public Sub DataReader_Dispose()
        Select Case _clientType
            Case clientType.generic
                Me._genericDataReader.Dispose()
            Case clientType.odbc
                Me.odbcDataReader.Dispose()
            Case clientType.oleDb
                Me.oledbDataReader.Dispose()
            Case clientType.oracle
                Me.oracleDataReader.Dispose()
            Case clientType.sql
                Me.sqlDataReader.Dispose()


        End Select
    End Sub

    ''' <summary>
    ''' Has no null check. close calls this last, after the connection and command have been
    ''' disposed, inside its own Try so any error is ignored.
    ''' </summary>
    Public Sub DataReader_Close()
        Select Case _clientType
            Case clientType.generic
                Me._genericDataReader.Close()
            Case clientType.odbc
                Me.odbcDataReader.Close()
            Case clientType.oleDb
                Me.oledbDataReader.Close()
            Case clientType.oracle
                Me.oracleDataReader.Close()
            Case clientType.sql
                Me.sqlDataReader.Close()

        End Select

    End Sub

    ''' <summary>
    ''' Returns the column metadata of the reader's current result set; requires a stored reader.
    ''' </summary>
    Public Function DataReader_GetSchemaTable() As DataTable
        Select Case _clientType
            Case clientType.generic
                Return Me._genericDataReader.GetSchemaTable
            Case clientType.odbc
                Return Me.odbcDataReader.GetSchemaTable
            Case clientType.oleDb
                Return Me.oledbDataReader.GetSchemaTable
            Case clientType.oracle
                Return Me.oracleDataReader.GetSchemaTable
            Case clientType.sql
                Return Me.sqlDataReader.GetSchemaTable
        End Select
        Return Nothing
    End Function

#End Region

#Region "connection"
    ''' <summary>
    ''' Connection fields for each provider; the constructor creates the one matching the client
    ''' type.
    ''' </summary>
    Private _genericConnection As Object

    Public odbcConnection As System.Data.Odbc.OdbcConnection
    Public oracleConnection As System.Data.OracleClient.OracleConnection
    Public sqlConnection As System.Data.SqlClient.SqlConnection
    Public oledbConnection As System.Data.OleDb.OleDbConnection
    ''' <summary>
    ''' 0 stands for the provider default in Connection_BeginTransaction; any other value is passed
    ''' to BeginTransaction for the four typed providers.
    ''' </summary>
    Public isolationLevel As IsolationLevel = 0
    ''' <summary>
    ''' Besides routing, the getter re-assigns the stored connection string to the live connection
    ''' whenever both exist, so every read can modify the connection object. That assignment can
    ''' throw, for example when SqlConnection refuses a new string while open, and the error is
    ''' swallowed, leaving the connection as it was. genericCommand, setCommand, setConnectionString
    ''' and close all read this property, so the re-assignment runs often.
    ''' </summary>
    Public Property genericConnection() As Object
        Get
            Dim connection As Object = Nothing

            Select Case _clientType
                Case clientType.generic
                    connection = Me._genericConnection
                Case clientType.odbc
                    connection = Me.odbcConnection
                Case clientType.oleDb
                    connection = Me.oledbConnection
                Case clientType.oracle
                    connection = Me.oracleConnection
                Case clientType.sql
                    connection = Me.sqlConnection
            End Select
            ' Uses And rather than AndAlso, so isEmpty is evaluated even when no connection
            ' exists.
            If Not IsNothing(connection) And Not SKYPECHATREMOVE.functions.isEmpty(Me.connectionString) Then
                Try
                    Me.Connection_ConnectionString = Me.connectionString
                Catch ex As Exception

                End Try

            End If
            Return connection
        End Get
        Set(ByVal value As Object)
            Select Case _clientType
                Case clientType.generic
                    Me._genericConnection = value
                Case clientType.odbc
                    Me.odbcConnection = value
                Case clientType.oleDb
                    Me.oledbConnection = value
                Case clientType.oracle
                    Me.oracleConnection = value
                Case clientType.sql
                    Me.sqlConnection = value
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Has no null check. close reaches it only after confirming genericConnection is not Nothing.
    ''' </summary>
    Public Sub Connection_Dispose()
        Select Case _clientType
            Case clientType.generic
                Me._genericConnection.Dispose()
            Case clientType.odbc
                Me.odbcConnection.Dispose()
            Case clientType.oleDb
                Me.oledbConnection.Dispose()
            Case clientType.oracle
                Me.oracleConnection.Dispose()
            Case clientType.sql
                Me.sqlConnection.Dispose()
        End Select
    End Sub
    Public Sub Connection_Close()
        Select Case _clientType
            Case clientType.generic
                Me._genericConnection.Close()
            Case clientType.odbc
                Me.odbcConnection.Close()
            Case clientType.oleDb
                Me.oledbConnection.Close()
            Case clientType.oracle
                Me.oracleConnection.Close()
            Case clientType.sql
                Me.sqlConnection.Close()
        End Select
    End Sub
    ''' <summary>
    ''' Re-applies the stored connection string before opening, so a string changed since the last
    ''' open takes effect. Any failure to open surfaces from the provider's Open call.
    ''' </summary>
    Public Sub Connection_Open()
        Me.setConnectionString()
        Select Case _clientType
            Case clientType.generic
                Me._genericConnection.Open()
            Case clientType.odbc
                Me.odbcConnection.Open()
            Case clientType.oleDb
                Me.oledbConnection.Open()
            Case clientType.oracle
                Me.oracleConnection.Open()
            Case clientType.sql
                Me.sqlConnection.Open()
        End Select
    End Sub
    ''' <summary>
    ''' Calls the private worker and discards every exception, including one raised by the
    ''' permission demand on the worker, so callers never see a failure here.
    ''' </summary>
    Public Sub Connection_InitializeLifetimeService()
        Try
            Me._Connection_InitializeLifetimeService()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The declarative demand requires every caller up the stack to hold the infrastructure
    ''' security permission before the body runs. InitializeLifetimeService comes from
    ''' MarshalByRefObject, which provider connection classes derive from; the lease object it
    ''' returns is discarded.
    ''' </summary>
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.Demand, Flags:=System.Security.Permissions.SecurityPermissionFlag.Infrastructure)> _
    Private Sub _Connection_InitializeLifetimeService()
        Me.setConnectionString()
        Select Case _clientType
            Case clientType.generic
                Me._genericConnection.InitializeLifetimeService()
            Case clientType.odbc
                Me.odbcConnection.InitializeLifetimeService()
            Case clientType.oleDb
                Me.oledbConnection.InitializeLifetimeService()
            Case clientType.oracle
                Me.oracleConnection.InitializeLifetimeService()
            Case clientType.sql
                Me.sqlConnection.InitializeLifetimeService()
        End Select
    End Sub

    ''' <summary>
    ''' Re-applies the connection string before reading State. setConnectionString assigns only when
    ''' the string differs, so an open connection with an unchanged string is left alone. The
    ''' generic branch converts the late-bound value with CInt.
    ''' </summary>
    Public ReadOnly Property Connection_State() As System.Data.ConnectionState
        Get
            Me.setConnectionString()
            Select Case _clientType
                Case clientType.generic
                    Return CInt(Me._genericConnection.State)
                Case clientType.odbc
                    Return Me.odbcConnection.State
                Case clientType.oleDb
                    Return Me.oledbConnection.State
                Case clientType.oracle
                    Return Me.oracleConnection.State
                Case clientType.sql
                    Return Me.sqlConnection.State
            End Select
            Return ConnectionState.Closed
        End Get
    End Property

    ''' <summary>
    ''' Forwards ConnectionString to the provider connection. Requires a connection to exist, and
    ''' the setter throws when the provider rejects the value, which the connectionString setter
    ''' catches and wraps.
    ''' </summary>
    Public Property Connection_ConnectionString() As String
        Get
            Select Case _clientType
                Case clientType.generic
                    Return Me._genericConnection.ConnectionString
                Case clientType.odbc
                    Return Me.odbcConnection.ConnectionString
                Case clientType.oleDb
                    Return Me.oledbConnection.ConnectionString
                Case clientType.oracle
                    Return Me.oracleConnection.ConnectionString
                Case clientType.sql
                    Return Me.sqlConnection.ConnectionString
            End Select
            Return Nothing
        End Get
        Set(ByVal value As String)

            Select Case _clientType
                Case clientType.generic
                    Me._genericConnection.ConnectionString = value
                Case clientType.odbc
                    Me.odbcConnection.ConnectionString = value
                Case clientType.oleDb
                    Me.oledbConnection.ConnectionString = value
                Case clientType.oracle
                    Me.oracleConnection.ConnectionString = value
                Case clientType.sql
                    Me.sqlConnection.ConnectionString = value
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Returns the new provider transaction as Object but does not store it. Callers must assign it
    ''' to genericTransaction for the commit and rollback helpers to see it, and to
    ''' Command_Transaction so commands run inside it. The connection must already be open.
    ''' </summary>
    Public Function Connection_BeginTransaction() As Object
        Me.setConnectionString()
        ' The value 0 is not a named IsolationLevel member; it is the marker for the provider default.
        If Me.isolationLevel = 0 Then
            Select Case _clientType
                Case clientType.generic
                    Return Me._genericConnection.BeginTransaction
                Case clientType.odbc
                    Return Me.odbcConnection.BeginTransaction
                Case clientType.oleDb
                    Return Me.oledbConnection.BeginTransaction
                Case clientType.oracle
                    Return Me.oracleConnection.BeginTransaction
                Case clientType.sql
                    Return Me.sqlConnection.BeginTransaction
            End Select
            Return Nothing
        Else
            Select Case _clientType
                Case clientType.generic
                    ' In the generic branch the parameterless overload is called here as well, so
                    ' isolationLevel does not reach generic connections.
                    Return Me._genericConnection.BeginTransaction
                Case clientType.odbc
                    Return Me.odbcConnection.BeginTransaction(Me.isolationLevel)
                Case clientType.oleDb
                    Return Me.oledbConnection.BeginTransaction(Me.isolationLevel)
                Case clientType.oracle
                    Return Me.oracleConnection.BeginTransaction(Me.isolationLevel)
                Case clientType.sql
                    Return Me.sqlConnection.BeginTransaction(Me.isolationLevel)
            End Select
            Return Nothing
        End If

    End Function

#End Region

#Region "command"
    ''' <summary>
    ''' Command fields for each provider; the constructor creates the one matching the client type.
    ''' </summary>
    Public odbcCommand As System.Data.Odbc.OdbcCommand
    Public oracleCommand As System.Data.OracleClient.OracleCommand
    Public sqlCommand As System.Data.SqlClient.SqlCommand
    Public oledbCommand As System.Data.OleDb.OleDbCommand
    Private _genericCommand As Object

    ''' <summary>
    ''' Besides routing, the getter attaches the current connection to the command on each read. A
    ''' provider may refuse that assignment, for example while a reader is open on the command; the
    ''' error is swallowed and the command is still returned.
    ''' </summary>
    Public Property genericCommand() As Object
        Get
            Dim command As Object = Nothing
            Select Case _clientType
                Case clientType.generic
                    command = Me._genericCommand
                Case clientType.odbc
                    command = Me.odbcCommand
                Case clientType.oleDb
                    command = Me.oledbCommand
                Case clientType.oracle
                    command = Me.oracleCommand
                Case clientType.sql
                    command = Me.sqlCommand
            End Select
            ' And evaluates both sides, so the genericConnection getter, with its
            ' connection-string side effect, runs even when no command exists.
            If Not IsNothing(command) And Not IsNothing(Me.genericConnection) Then
                Try
                    Me.Command_Connection = Me.genericConnection

                Catch ex As Exception

                End Try
            End If
            Return command
        End Get
        Set(ByVal value As Object)
            Select Case _clientType
                Case clientType.generic
                    Me._genericCommand = value
                Case clientType.odbc
                    Me.odbcCommand = value
                Case clientType.oleDb
                    Me.oledbCommand = value
                Case clientType.oracle
                    Me.oracleCommand = value
                Case clientType.sql
                    Me.sqlCommand = value
            End Select
        End Set
    End Property

    ''' <summary>
    ''' The getter calls setCommand first; the setter does not. Assign the transaction from
    ''' Connection_BeginTransaction here: SqlClient, for one, refuses to execute a command on a
    ''' connection with a pending local transaction unless the command carries it.
    ''' </summary>
    Public Property Command_Transaction() As Object
        Get
            Me.setCommand()
            Select Case _clientType
                Case clientType.generic
                    Return Me._genericCommand.Transaction
                Case clientType.odbc
                    Return Me.odbcCommand.Transaction
                Case clientType.oleDb
                    Return Me.oledbCommand.Transaction
                Case clientType.oracle
                    Return Me.oracleCommand.Transaction
                Case clientType.sql
                    Return Me.sqlCommand.Transaction
            End Select
            Return Nothing
        End Get
        Set(ByVal value As Object)
            Select Case _clientType
                Case clientType.generic
                    Me._genericCommand.Transaction = value
                Case clientType.odbc
                    Me.odbcCommand.Transaction = value
                Case clientType.oleDb
                    Me.oledbCommand.Transaction = value
                Case clientType.oracle
                    Me.oracleCommand.Transaction = value
                Case clientType.sql
                    Me.sqlCommand.Transaction = value
            End Select
        End Set
    End Property

    ''' <summary>
    ''' The getter re-attaches the connection through setCommand before reading the text; the setter
    ''' only forwards the value.
    ''' </summary>
    Public Property Command_CommandText() As String
        Get
            Me.setCommand()
            Select Case _clientType
                Case clientType.generic
                    Return Me._genericCommand.CommandText
                Case clientType.odbc
                    Return Me.odbcCommand.CommandText
                Case clientType.oleDb
                    Return Me.oledbCommand.CommandText
                Case clientType.oracle
                    Return Me.oracleCommand.CommandText
                Case clientType.sql
                    Return Me.sqlCommand.CommandText
            End Select
            Return Nothing

        End Get
        Set(ByVal value As String)
            Select Case _clientType
                Case clientType.generic
                    Me._genericCommand.CommandText = value
                Case clientType.odbc
                    Me.odbcCommand.CommandText = value
                Case clientType.oleDb
                    Me.oledbCommand.CommandText = value
                Case clientType.oracle
                    Me.oracleCommand.CommandText = value
                Case clientType.sql
                    Me.sqlCommand.CommandText = value
            End Select
        End Set
    End Property
    ''' <summary>
    ''' Does not call setCommand: setCommand reads this property, so adding that call here would
    ''' recurse without end. The getter requires a command to exist.
    ''' </summary>
    Public Property Command_Connection() As Object
        Get
            Select Case _clientType
                Case clientType.generic
                    Return Me._genericCommand.Connection
                Case clientType.odbc
                    Return Me.odbcCommand.Connection
                Case clientType.oleDb
                    Return Me.oledbCommand.Connection
                Case clientType.oracle
                    Return Me.oracleCommand.Connection
                Case clientType.sql
                    Return Me.sqlCommand.Connection
            End Select
            Return Nothing
        End Get
        Set(ByVal value As Object)
            Select Case _clientType
                Case clientType.generic
                    Me._genericCommand.Connection = value
                Case clientType.odbc
                    Me.odbcCommand.Connection = value
                Case clientType.oleDb
                    Me.oledbCommand.Connection = value
                Case clientType.oracle
                    Me.oracleCommand.Connection = value
                Case clientType.sql
                    Me.sqlCommand.Connection = value
            End Select
        End Set
    End Property
    ''' <summary>
    ''' setCommand first makes sure the command uses the current connection, which must already be
    ''' open. The reader is returned as Object and is not stored, so assign it to genericDataReader
    ''' if the DataReader_* members or close should reach it.
    ''' </summary>
    Public Function Command_ExecuteReader() As Object
        Me.setCommand()
        Select Case _clientType
            Case clientType.generic
                Return Me._genericCommand.ExecuteReader
            Case clientType.odbc
                Return Me.odbcCommand.ExecuteReader

            Case clientType.oleDb
                Return Me.oledbCommand.ExecuteReader
            Case clientType.oracle
                Return Me.oracleCommand.ExecuteReader
            Case clientType.sql
                Return Me.sqlCommand.ExecuteReader
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the first column of the first row, or Nothing when the result is empty, as the
    ''' provider's ExecuteScalar does.
    ''' </summary>
    Public Function Command_ExecuteScalar() As Object
        Me.setCommand()
        Select Case _clientType
            Case clientType.generic
                Return Me._genericCommand.ExecuteScalar
            Case clientType.odbc
                Return Me.odbcCommand.ExecuteScalar
            Case clientType.oleDb
                Return Me.oledbCommand.ExecuteScalar
            Case clientType.oracle
                Return Me.oracleCommand.ExecuteScalar
            Case clientType.sql
                Return Me.sqlCommand.ExecuteScalar
        End Select
        Return Nothing

    End Function
    ''' <summary>
    ''' The affected-row count that ExecuteNonQuery returns is discarded.
    ''' </summary>
    Public Sub Command_ExecuteNonQuery()
        Me.setCommand()
        Select Case _clientType
            Case clientType.generic
                Me._genericCommand.ExecuteNonQuery()
            Case clientType.odbc
                Me.odbcCommand.ExecuteNonQuery()
            Case clientType.oleDb
                Me.oledbCommand.ExecuteNonQuery()
            Case clientType.oracle
                Me.oracleCommand.ExecuteNonQuery()
            Case clientType.sql
                Me.sqlCommand.ExecuteNonQuery()
        End Select
    End Sub

    ''' <summary>
    ''' Adds a parameter by name and value to the current command. With ODBC the query placeholder
    ''' is "?" (see getOdbc) and parameters bind by position, so the order of these calls must match
    ''' the order of the placeholders. The Oracle branch uses the Add(name, value) overload instead
    ''' of AddWithValue.
    ''' </summary>
    Public Sub Command_Parameters_Add(ByVal parameterName As String, ByVal parameterValue As Object)
        Me.setCommand()
        Select Case _clientType
            Case clientType.generic
                Me._genericCommand.Parameters.AddWithValue(parameterName, parameterValue)
            Case clientType.odbc
                Me.odbcCommand.Parameters.AddWithValue(parameterName, parameterValue)
            Case clientType.oleDb
                Me.oledbCommand.Parameters.AddWithValue(parameterName, parameterValue)
            Case clientType.oracle
                Me.oracleCommand.Parameters.Add(parameterName, parameterValue)
            Case clientType.sql
                Me.sqlCommand.Parameters.AddWithValue(parameterName, parameterValue)
        End Select
    End Sub

    ''' <summary>
    ''' Call before reusing the command with new values; otherwise the earlier parameters stay in
    ''' the collection and new ones are appended after them.
    ''' </summary>
    Public Sub Command_Parameters_Clear()
        Me.setCommand()
        Select Case _clientType
            Case clientType.generic
                Me._genericCommand.Parameters.Clear()
            Case clientType.odbc
                Me.odbcCommand.Parameters.Clear()
            Case clientType.oleDb
                Me.oledbCommand.Parameters.Clear()
            Case clientType.oracle
                Me.oracleCommand.Parameters.Clear()
            Case clientType.sql
                Me.sqlCommand.Parameters.Clear()
        End Select
    End Sub

    ''' <summary>
    ''' Has no null check. close calls it only when genericCommand is not Nothing.
    ''' </summary>
    Public Sub Command_Dispose()
        Select Case _clientType
            Case clientType.generic
                Me._genericCommand.Dispose()
            Case clientType.odbc
                Me.odbcCommand.Dispose()
            Case clientType.oleDb
                Me.oledbCommand.Dispose()
            Case clientType.oracle
                Me.oracleCommand.Dispose()
            Case clientType.sql
                Me.sqlCommand.Dispose()
        End Select
    End Sub

    ''' <summary>
    ''' Disposes the connection the command points to, which after setCommand is normally the same
    ''' object as genericConnection. close calls it after disposing genericConnection, inside a Try.
    ''' </summary>
    Public Sub Command_Connection_Dispose()
        Select Case _clientType
            Case clientType.generic
                Me._genericCommand.Connection.Dispose()
            Case clientType.odbc
                Me.odbcCommand.Connection.Dispose()
            Case clientType.oleDb
                Me.oledbCommand.Connection.Dispose()
            Case clientType.oracle
                Me.oracleCommand.Connection.Dispose()
            Case clientType.sql
                Me.sqlCommand.Connection.Dispose()
        End Select
    End Sub
    ''' <summary>
    ''' setCommand runs first, so the state read is normally that of genericConnection. The generic
    ''' branch converts the late-bound value with CInt.
    ''' </summary>
    Public ReadOnly Property Command_Connection_State() As ConnectionState
        Get
            Me.setCommand()
            Select Case _clientType
                Case clientType.generic
                    Return CInt(Me._genericCommand.Connection.State)
                Case clientType.odbc
                    Return Me.odbcCommand.Connection.State
                Case clientType.oleDb
                    Return Me.oledbCommand.Connection.State
                Case clientType.oracle
                    Return Me.oracleCommand.Connection.State
                Case clientType.sql
                    Return Me.sqlCommand.Connection.State
            End Select
            Return ConnectionState.Closed
        End Get
    End Property

    ''' <summary>
    ''' Closes the command's connection; has no null check, so the command and its connection must
    ''' exist.
    ''' </summary>
    Public Sub Command_Connection_Close()
        Select Case _clientType
            Case clientType.generic
                Me._genericCommand.Connection.Close()
            Case clientType.odbc
                Me.odbcCommand.Connection.Close()
            Case clientType.oleDb
                Me.oledbCommand.Connection.Close()
            Case clientType.oracle
                Me.oracleCommand.Connection.Close()
            Case clientType.sql
                Me.sqlCommand.Connection.Close()
        End Select

    End Sub

    ''' <summary>
    ''' Makes the command's Connection the same object as genericConnection, comparing references
    ''' with Is so that a correct link is not reassigned. Reading genericCommand already attempts
    ''' this attachment, so the check matters mostly when that attempt failed. Errors are swallowed,
    ''' and the caller carries on with whatever connection the command already had.
    ''' </summary>
    Private Sub setCommand()
        ' And evaluates both getters, each with its own side effect, even when the first is
        ' Nothing.
        If Not IsNothing(Me.genericCommand) And Not IsNothing(Me.genericConnection) Then
            Try
                If Not Me.Command_Connection Is Me.genericConnection Then
                    Me.Command_Connection = Me.genericConnection

                End If
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Pushes _connectionString into the connection only when the connection's own string is empty
    ''' or different. Example: stored "A" and connection "A" gives no assignment, while stored "A"
    ''' and connection "B" assigns "A". An open connection with the right string is therefore left
    ''' alone, since a provider may reject any assignment while open.
    ''' </summary>
    Private Sub setConnectionString()
        If Not IsNothing(Me.genericConnection) And Not SKYPECHATREMOVE.functions.isEmpty(Me._connectionString) Then
            Try
                ' Or rather than OrElse, so Connection_ConnectionString is read twice even when
                ' the first test already succeeds.
                If SKYPECHATREMOVE.functions.isEmpty(Me.Connection_ConnectionString) Or Not Me.Connection_ConnectionString = Me._connectionString Then
                    Me.Connection_ConnectionString = Me._connectionString

                End If
            Catch ex As Exception

            End Try
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Holds the last string given to connectionString. setToNothing does not clear it.
    ''' </summary>
    Private _connectionString As String

    ''' <summary>
    ''' Setting normalizes the value through toStr, keeps a copy, lets sqlDialect adjust itself from
    ''' it, then pushes it to the connection and re-attaches the command. The stored value changes
    ''' before the push, so it keeps the new string even when the connection rejects it.
    ''' </summary>
    Public Property connectionString() As String
        Get
            Return Me._connectionString

        End Get
        Set(ByVal Value As String)
            Me._connectionString = String.Copy(SKYPECHATREMOVE.functions.toStr(Value, False))
            ' Must follow the assignment to _connectionString, because it reads the string back
            ' through this property, and needs sqlDialect to exist, which the constructor creates
            ' first.
            Me.sqlDialect.setTypeByConnection(Me, Me.connectionString)
            Try
                Me.Connection_ConnectionString = Me.connectionString

            Catch err As Exception
                Dim err_msg As String = "Lanranex client object: Connection string error.{0}Details: database client ""{1}"" cannot accept connection string :{2}{0}{0}Change connection string and/or client."
                ' The connection string is left out of the message: it may hold a password.
                err_msg = String.Format(err_msg, vbCrLf, ToString, vbCrLf & " Error message:" & err.Message)
                ' Callers receive a plain System.Exception whose message starts with the
                ' provider's message followed by the formatted details; the provider exception is
                ' not attached as an inner exception.
                Throw New System.Exception(err.Message & " " & err_msg)
            End Try
            ' Reached only when the connection accepted the string, since the Throw above leaves
            ' the setter.
            Me.setCommand()
        End Set
    End Property

    ''' <summary>
    ''' Public and replaceable: getNewInstance assigns this client's instance to the copy so both
    ''' share it.
    ''' </summary>
    Public sqlDialect As sqlDialect
    ''' <summary>
    ''' Order matters: sqlDialect must exist before connectionString is set, and the client type
    ''' must be known before the components are stored.
    ''' </summary>
    Public Sub New(ByVal connectionString As String, ByVal connectionType As System.Type, ByVal commandType As System.Type, ByVal dataAdapterType As System.Type, ByVal commandBuilderType As System.Type)
        Me.commandBuilderType = commandBuilderType
        Me.connectionType = connectionType
        Me.commandType = commandType
        Me.dataAdapterType = dataAdapterType
        Me.sqlDialect = New sqlDialect

        ' Must come before the generic setters below: with _clientType still at its default of
        ' generic (0), every object would land in the Object fields and the typed fields would
        ' stay Nothing.
        _clientType = getClientType(connectionType)
        ' Each component is created with its parameterless constructor; the connection exists
        ' before connectionString is set, so the setter has a connection to push the string into.
        Me.genericConnection = Activator.CreateInstance(connectionType)
        Me.genericCommand = Activator.CreateInstance(commandType)
        Me.genericDataAdapter = Activator.CreateInstance(dataAdapterType)
        Me.genericCommandBuilder = Activator.CreateInstance(commandBuilderType)

        ' Runs the full setter: the dialect update, the push into the connection and setCommand.
        ' If the connection rejects the string, the exception leaves the constructor and
        ' storeConnectionString is not reached.
        Me.connectionString = connectionString
        ' Records the string in the shared store after the setter succeeds.
        storeConnectionString(connectionString)
    End Sub

    ''' <summary>
    ''' One table shared by every client in the process, created lazily by whichever of the two
    ''' members below runs first.
    ''' </summary>
    Shared Private connStringStore As Hashtable

    ''' <summary>
    ''' Looks up an entry by key, which storeConnectionString makes from the string's hash code as
    ''' decimal text, and returns the decrypted string. When the key is absent it returns an empty
    ''' string rather than Nothing.
    ''' </summary>
    Public Shared ReadOnly Property getSoredConnectionString(ByVal hash As String) As String
        Get
            If IsNothing(connStringStore) Then
                connStringStore = New Hashtable
            End If
            If connStringStore.ContainsKey(hash) Then
                Return General.cryptogram.localDecrypt(SKYPECHATREMOVE.functions.toStr(connStringStore.Item(hash), False))
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Stores the encrypted string under its key only when the key is not present yet, so the first
    ''' string stored under a key keeps it. The Try around Add discards the ArgumentException
    ''' Hashtable throws for a key that is already present.
    ''' </summary>
    Private Sub storeConnectionString(ByVal connectionString As String)
        If IsNothing(connStringStore) Then
            connStringStore = New Hashtable

        End If

        ' The key depends only on String.GetHashCode, so equal strings always share one key.
        Dim Key As String = connectionString.GetHashCode.ToString
        If connStringStore.ContainsKey(Key) = False Then

            Dim encryptedDatabaseString As String
            encryptedDatabaseString = General.cryptogram.localEncrypt(connectionString)
            Try
                connStringStore.Add(Key, encryptedDatabaseString)
            Catch ex As Exception

            End Try
        End If

    End Sub

    ''' <summary>
    ''' Compares exact Type objects with Is. Example: GetType(OracleConnection) maps to oracle,
    ''' while any other type, including a class derived from one of the four, maps to generic and is
    ''' then handled through late binding.
    ''' </summary>
    Private Function getClientType(ByVal connectionType As Type) As clientType
        If connectionType Is GetType(System.Data.Odbc.OdbcConnection) Then
            Return clientType.odbc

        ElseIf connectionType Is GetType(System.Data.OleDb.OleDbConnection) Then
            Return clientType.oleDb

        ElseIf connectionType Is GetType(System.Data.SqlClient.SqlConnection) Then
            Return clientType.sql

        ElseIf connectionType Is GetType(System.Data.OracleClient.OracleConnection) Then
            Return clientType.oracle

        Else
            Return clientType.generic

        End If
    End Function

    ''' <summary>
    ''' Recreates the four components for the current client type, writing straight into the typed
    ''' fields (or, for generic, through the generic setters), and replaces whatever objects those
    ''' fields held.
    ''' </summary>
    Private Sub init()

        Select Case _clientType
            Case clientType.generic
                Me.genericConnection = Activator.CreateInstance(connectionType)
                Me.genericCommand = Activator.CreateInstance(commandType)
                Me.genericDataAdapter = Activator.CreateInstance(dataAdapterType)
                Me.genericCommandBuilder = Activator.CreateInstance(commandBuilderType)
            Case clientType.odbc
                Me.odbcConnection = Activator.CreateInstance(connectionType)
                Me.odbcCommand = Activator.CreateInstance(commandType)
                Me.odbcDataAdapter = Activator.CreateInstance(dataAdapterType)
                Me.odbcCommandBuilder = Activator.CreateInstance(commandBuilderType)
            Case clientType.oleDb
                Me.oledbConnection = Activator.CreateInstance(connectionType)
                Me.oledbCommand = Activator.CreateInstance(commandType)
                Me.oledbDataAdapter = Activator.CreateInstance(dataAdapterType)
                Me.oledbCommandBuilder = Activator.CreateInstance(commandBuilderType)
            Case clientType.oracle
                Me.oracleConnection = Activator.CreateInstance(connectionType)
                Me.oracleCommand = Activator.CreateInstance(commandType)
                Me.oracleDataAdapter = Activator.CreateInstance(dataAdapterType)
                Me.oracleCommandBuilder = Activator.CreateInstance(commandBuilderType)

            Case clientType.sql
                Me.sqlConnection = Activator.CreateInstance(connectionType)
                Me.sqlCommand = Activator.CreateInstance(commandType)
                Me.sqlDataAdapter = Activator.CreateInstance(dataAdapterType)
                Me.sqlCommandBuilder = Activator.CreateInstance(commandBuilderType)


        End Select

    End Sub


    ''' <summary>
    ''' True when the dialect's parameterQueryFormat contains "{0}", so the format is a template a
    ''' parameter name is inserted into, such as "@{0}". getOdbc sets "?", which has no placeholder,
    ''' so ODBC clients report False and use positional parameters.
    ''' </summary>
    Public Function isNamedParameter() As Boolean

        If InStr(Me.sqlDialect.parameterQueryFormat, "{0}") > 0 Then
            Return True

        Else
            Return False

        End If


    End Function

    ''' <summary>
    ''' Builds a new client from the same provider types and a copy of the stored string, running
    ''' the full constructor again, including storeConnectionString. It then replaces the new
    ''' client's dialect with this one, so both clients share a single sqlDialect and a change
    ''' through either shows in both. The connection, command, adapter and builder are new objects,
    ''' and no transaction or reader is carried over.
    ''' </summary>
    Public Function getNewInstance() As client
        Dim newClient As client = New client(String.Copy(Me.connectionString), Me.connectionType, Me.commandType, Me.dataAdapterType, Me.commandBuilderType)
        newClient.sqlDialect = Me.sqlDialect
        Return newClient

    End Function

    ''' <summary>
    ''' Returns an unbound builder; setNewCommandBuilderAndDataAdapter is the member that stores one
    ''' and binds it to the adapter.
    ''' </summary>
    Public Function getNewCommandBuilder() As Object
        Return Activator.CreateInstance(Me.commandBuilderType)

    End Function

    ''' <summary>
    ''' Tears down the components in order: connection, the command's connection, command, data
    ''' adapter, command builder, reader. Each step has its own Try, so a failure in one does not
    ''' stop the rest. Reading genericConnection and genericCommand here still runs their
    ''' re-assignment side effects. Fields are not cleared; call setToNothing afterwards to drop the
    ''' references.
    ''' </summary>
    Public Sub close()
        If Not IsNothing(Me.genericConnection) Then
            Try
                ' Closes only a connection reported as Open; a connection in any other state goes
                ' straight to Dispose.
                If Me.Connection_State = ConnectionState.Open Then
                    Try
                        Me.Connection_Close()
                    Catch

                    End Try

                End If
            Catch ex As Exception

            End Try
            Try
                Me.Connection_Dispose()
            Catch

            End Try

        End If

        If Not IsNothing(Me.genericCommand) Then
            ' The command normally shares genericConnection, which is already disposed by this
            ' point, so its state usually reads Closed and only Dispose runs again.
            If Not IsNothing(Me.Command_Connection) Then
                Try
                    If Me.Command_Connection_State = ConnectionState.Open Then
                        Try
                            Me.Command_Connection_Close()

                        Catch

                        End Try

                    End If

                Catch ex As Exception

                End Try
                Try
                    Me.Command_Connection_Dispose()
                Catch

                End Try

            End If
            Try
                Me.Command_Dispose()
            Catch

            End Try

        End If

        ' Checked through genericDataAdapter, so only the adapter for the current client type is
        ' disposed.
        Try
            If Not IsNothing(Me.genericDataAdapter) Then
                Me.DataAdapter_Dispose()
            End If
        Catch ex As Exception

        End Try
        Try
            If Not IsNothing(Me.genericCommandBuilder) Then
                Me.commandBuilder_Dispose()
            End If
        Catch ex As Exception

        End Try

        ' The reader is only closed, not disposed, and only when one was stored through
        ' genericDataReader.
        Try
            If Not IsNothing(Me.genericDataReader) Then
                Me.DataReader_Close()
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Drops references without closing anything, so call close first. The generic setters clear
    ''' only the field for the current client type; the typed assignments below then clear every
    ''' provider's fields. connectionString, sqlDialect and the shared store are untouched, and
    ''' afterwards the dispatching members throw NullReferenceException until components are
    ''' assigned again.
    ''' </summary>
    Public Sub setToNothing()
        Me.genericConnection = Nothing
        Me.genericCommand = Nothing
        Me.genericDataAdapter = Nothing
        Me.genericTransaction = Nothing
        Me.genericCommandBuilder = Nothing
        Me.genericDataReader = Nothing

        Me.odbcTransaction = Nothing
        Me.oracleTransaction = Nothing

        Me.sqlTransaction = Nothing
        Me.oledbTransaction = Nothing

        Me.odbcCommandBuilder = Nothing
        Me.oledbCommandBuilder = Nothing
        Me.oracleCommandBuilder = Nothing
        Me.sqlCommandBuilder = Nothing


        Me.odbcDataAdapter = Nothing
        Me.oracleDataAdapter = Nothing
        Me.sqlDataAdapter = Nothing
        Me.oledbDataAdapter = Nothing

        Me.odbcDataReader = Nothing
        Me.oracleDataReader = Nothing
        Me.sqlDataReader = Nothing
        Me.oledbDataReader = Nothing

        Me.odbcConnection = Nothing
        Me.oracleConnection = Nothing
        Me.sqlConnection = Nothing
        Me.oledbConnection = Nothing

        Me.odbcCommand = Nothing
        Me.oracleCommand = Nothing
        Me.sqlCommand = Nothing
        Me.oledbCommand = Nothing


    End Sub


    ''' <summary>
    ''' Sets "?" as the parameter format, which makes isNamedParameter return False. The dialect
    ''' type stays as setTypeByConnection left it during construction.
    ''' </summary>
    Public Shared Function getOdbc(ByVal connectionString As String) As client
        Dim newClient As client = New client(connectionString, GetType(System.Data.Odbc.OdbcConnection), GetType(System.Data.Odbc.OdbcCommand), GetType(System.Data.Odbc.OdbcDataAdapter), GetType(System.Data.Odbc.OdbcCommandBuilder))
        newClient.sqlDialect.parameterQueryFormat = "?"
        Return newClient
    End Function


    ''' <summary>
    ''' Defaults to pre2005 when no version is given. The dialect type is set after the constructor,
    ''' so it overrides whatever setTypeByConnection chose from the string.
    ''' </summary>
    Public Shared Function getMsSql(ByVal connectionString As String, Optional ByVal version As sqlDialect.versionMsSql = SqlDialect.versionMsSql.pre2005) As client

        Dim newClient As client = New client(connectionString, GetType(System.Data.SqlClient.SqlConnection), GetType(System.Data.SqlClient.SqlCommand), GetType(System.Data.SqlClient.SqlDataAdapter), GetType(System.Data.SqlClient.SqlCommandBuilder))
        newClient.sqlDialect.type = Data.sqlDialect.types.msSQL
        newClient.sqlDialect.setVersionMsSQL(version)

        Return newClient

    End Function


    ''' <summary>
    ''' Sets the dialect type to oracle after construction, overriding what setTypeByConnection
    ''' chose.
    ''' </summary>
    Public Shared Function getOracle(ByVal connectionString As String) As client
        Dim newClient As client = New client(connectionString, GetType(System.Data.OracleClient.OracleConnection), GetType(System.Data.OracleClient.OracleCommand), GetType(System.Data.OracleClient.OracleDataAdapter), GetType(System.Data.OracleClient.OracleCommandBuilder))
        newClient.sqlDialect.type = Data.sqlDialect.types.oracle
        Return newClient
    End Function

    ''' <summary>
    ''' Coarser choice used by getClient and getSimpleClientType; sqlServer means detect the version
    ''' by querying the server (see getClient). Members take the implicit values 0 to 4 in
    ''' declaration order.
    ''' </summary>
    Public Enum simpleClientType
        sqlServer
        sqlServer2005
        sqlserverPre2005
        oracle
        odbc
    End Enum


    ''' <summary>
    ''' Maps the current client back to a simple type. For SQL Server the dialect's limit mode
    ''' decides: top gives sqlserverPre2005, anything else sqlServer2005. Generic and OLE DB clients
    ''' fall through to sqlServer, which getClient would treat as a SQL Server to probe.
    ''' </summary>
    Public ReadOnly Property getSimpleClientType() As simpleClientType
        Get
            Select Case Me.currentClienType
                Case clientType.odbc
                    Return simpleClientType.odbc
                Case clientType.oracle
                    Return simpleClientType.oracle
                Case clientType.sql
                    If Me.sqlDialect.limitMode = SqlDialect.limitModes.top Then
                        Return simpleClientType.sqlserverPre2005
                    Else
                        Return simpleClientType.sqlServer2005
                    End If
            End Select
            Return simpleClientType.sqlServer
        End Get
    End Property


    ''' <summary>
    ''' Factory keyed by simple type. Only the sqlServer case contacts the database, to pick a
    ''' dialect version; the other cases call the matching factory directly. A value matching no
    ''' Case returns Nothing.
    ''' </summary>
    Public Shared Function getClient(ByVal simpleClientType As simpleClientType, ByVal connectionDBString As String) As client
        Dim newClient As client = Nothing
        Select Case simpleClientType
            Case simpleClientType.sqlServer

                Dim version As sqlDialect.versionMsSql
                Dim msSqlVersion As String = ""
                version = SqlDialect.versionMsSql.pre2005
                Try
                    ' The probe runs on its own client, not on the one returned. Any failure, such
                    ' as an unreachable server, is swallowed, leaving msSqlVersion empty and the
                    ' version at pre2005.
                    Dim probeClient As client = client.getMsSql(connectionDBString)
                    Dim probe As dataAccess = New dataAccess(probeClient)
                    msSqlVersion = SKYPECHATREMOVE.functions.toStr(probe.executeScalar("SELECT @@VERSION", Nothing), True)
                    probeClient.close()
                    probe.close()

                Catch ex As Exception

                End Try

                ' Reads a single character at position 29 of the @@VERSION text. Example:
                ' "Microsoft SQL Server 2005 - 9.00..." has "9" there, and 9 > 8 selects is2005,
                ' while "Microsoft SQL Server 2000 - 8.00..." has "8" and stays pre2005. The
                ' length check makes sure position 29 exists.
                If Len(msSqlVersion) > 30 Then
                    If msSqlVersion.StartsWith("Microsoft SQL Server") Then
                        Dim versionNumeric As Integer = SKYPECHATREMOVE.functions.toInt(Mid(msSqlVersion, 29, 1))
                        If versionNumeric > 8 Then
                            version = SqlDialect.versionMsSql.is2005

                        End If

                    End If

                End If
                ' Builds a fresh client with the chosen version; the probe client is not reused.
                newClient = client.getMsSql(connectionDBString, version)

            Case simpleClientType.sqlServer2005
                newClient = client.getMsSql(connectionDBString, SqlDialect.versionMsSql.is2005)

            Case simpleClientType.sqlserverPre2005
                newClient = client.getMsSql(connectionDBString, SqlDialect.versionMsSql.pre2005)

            Case simpleClientType.oracle
                newClient = client.getOracle(connectionDBString)
            Case simpleClientType.odbc
                newClient = client.getOdbc(connectionDBString)
        End Select
        Return newClient

    End Function

End Class
End Namespace
