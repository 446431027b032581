' Runs SQL through a wrapped client and keeps results in a per-instance DataSet: it fills tables,
' executes readers, scalars and non-queries, and builds INSERT or UPDATE statements from field
' hashtables. Statements run by fillDataSet, setDataReader, executeSQL and executeScalar pass
' through setParameters, where the client's SQL dialect prepares them and placeholders stay named
' or become positional. executeSQL and executeScalar open a closed connection and close it
' afterwards, while an already open one, such as a transaction's from transactionBegin, is left
' open. Table schemas are cached in one list shared by all instances and used for column case and
' identity lookups.
Imports System.Text
Imports SKYPECHATREMOVE.functions

Namespace Data
    ''' <summary>
    ''' Each instance owns one client, one default DataSet, a parent-query cache and a store cache.
    ''' The schema cache is Shared and so is seen by every instance.
    ''' </summary>
    <Serializable()> _
    Public Class dataAccess
        'schemaTable column names collection
        Enum schemaColumn
            ''' <summary>
            ''' getSchemaData turns a member into text with ToString and reads the schema column of
            ''' that name, so each member name must match a column of the reader's schema table
            ''' exactly.
            ''' </summary>
            ColumnName
            ColumnOrdinal
            ColumnSize
            NumericPrecision
            NumericScale
            DataType
            ProviderType
            IsLong
            AllowDBNull
            IsReadOnly
            IsRowVersion
            IsUnique
            IsKey
            IsAutoIncrement
            BaseSchemaName
            BaseCatalogName
            BaseTableName
            BaseColumnName
        End Enum

        ''' <summary>
        ''' Filled by findParents only when its cache argument is True, keyed by the lowercased
        ''' parent query and holding the loaded DataTable. Nothing in this class removes entries,
        ''' and clearDataSet leaves it as it is.
        ''' </summary>
        Private parentsCache As New Hashtable

        ''' <summary>
        ''' Set in New to what client.getNewInstance returns rather than to the argument, and
        ''' replaced the same way by clearDataSet. All database work of this class goes through it.
        ''' </summary>
        Public client As client
        ''' <summary>
        ''' Read by updateRecord: False sends records to basic_updateRecord, which writes INSERT or
        ''' UPDATE text, and True sends them to alternative_updateRecord, which edits rows in a
        ''' loaded DataTable and saves them through the data adapter.
        ''' </summary>
        Public alternativeUpdate As Boolean = False
        ''' <summary>
        ''' Target of fillDataSet and of the table-adding methods. getDataTable hands out tables
        ''' that stay in it, and close clears and disposes it, after which clearDataSet puts a new
        ''' one in its place.
        ''' </summary>
        Public defaultDataset As DataSet
        ''' <summary>
        ''' Shared by all instances in the process. It holds schema DataTables named after their
        ''' database tables and is only read and filled through getCachedSchemaData.
        ''' </summary>
        Private Shared _existingSchemasList As ArrayList

        ''' <summary>
        ''' When True, a parameter whose value is DBNull is not bound: its placeholder is replaced
        ''' in the SQL text by dbNullValue, and no command parameter is added for it.
        ''' </summary>
        Private replaceDbNull As Boolean = True
        Private dbNullValue As String = "NULL"
        ''' <summary>
        ''' Used by both update paths. A field value of Nothing becomes DBNull before any SQL or row
        ''' is built from it.
        ''' </summary>
        Public convertNothingToDBNullOnUpdate As Boolean = True

        ''' <summary>
        ''' Read by throwError. True throws a new exception whose message includes the SQL text, and
        ''' False rethrows the exception that was caught.
        ''' </summary>
        Public Shared showExtendedErrorDescription As Boolean = False

        Private Sub setValues()
            defaultDataset = New DataSet
        End Sub

        ''' <summary>
        ''' Only the new instance from getNewInstance is stored. The constructor then gives the
        ''' instance a fresh empty DataSet.
        ''' </summary>
        Public Sub New(ByVal client As client)
            Me.client = client.getNewInstance
            setValues()
        End Sub

        ''' <summary>
        ''' The list is created on first use, so this property never returns Nothing. As a result,
        ''' the IsNothing test in getCachedSchemaData always passes.
        ''' </summary>
        Private Shared ReadOnly Property existingSchemasList() As ArrayList
            Get
                If IsNothing(_existingSchemasList) Then _existingSchemasList = New ArrayList
                Return Data.dataAccess._existingSchemasList
            End Get
        End Property

        ''' <summary>
        ''' In the extended branch, only text travels on as the message of a new Exception.
        ''' Otherwise, ex itself is thrown with Throw ex. Either way the method always ends in an
        ''' exception.
        ''' </summary>
        Private Sub throwError(ByVal ex As Exception, ByVal text As String)
            If Data.dataAccess.showExtendedErrorDescription Then
                Throw New Exception(text)
            Else
                Throw ex
            End If
        End Sub

        ''' <summary>
        ''' Works on a DataSet supplied by the caller rather than on defaultDataset. A table of the
        ''' same name is removed first, so the Add cannot fail on a duplicate name.
        ''' </summary>
        Public Sub addTableToDataSet(ByRef dataSet As DataSet, ByRef sqlStatement As String, ByVal tableName As String, _
            Optional ByVal defaultDataViewSort As String = Nothing, Optional ByVal parameters As Hashtable = Nothing)
            Dim dataTable As DataTable
            removeDatasetTable(tableName, dataSet)
            dataTable = functions.getDataTableAsNewInstance(sqlStatement, client, tableName, parameters)
            ' A DataTable can belong to only one DataSet, so a copy is added rather than the
            ' returned table.
            dataSet.Tables.Add(dataTable.Copy)
            ' The sort is set through the DataSet's DefaultViewManager settings for tableName,
            ' which need the table to be present, as it is after the Add.
            If Not IsNothing(defaultDataViewSort) Then dataSet.DefaultViewManager.DataViewSettings(tableName).Sort = defaultDataViewSort
        End Sub

        ''' <summary>
        ''' Replaces any table of that name in defaultDataset and returns defaultDataset itself
        ''' rather than the table. Callers pick the table out by tableName.
        ''' </summary>
        Public Function addTableToDataSet(ByVal sqlStatement As String, ByVal tableName As String, Optional ByVal parameters As Hashtable = Nothing) As DataSet
            removeDatasetTable(tableName)
            fillDataSet(sqlStatement, tableName, parameters)
            Return defaultDataset
        End Function

        ''' <summary>
        ''' Fills defaultDataset under tableName through the client's data adapter, using the shared
        ''' generic command as its select command. Afterwards the client renews its command builder
        ''' and adapter, and MissingSchemaAction is set to AddWithKey on the renewed adapter for
        ''' later use.
        ''' </summary>
        Private Function fillDataSet(ByVal sqlStatement As String, ByVal tableName As String, Optional ByVal parameters As Hashtable = Nothing) As DataSet
            client.dataAdapter_SelectCommand = client.genericCommand
            ' Without a transaction, the connection is closed first and any error from that is
            ' ignored. With a transaction, its open connection is kept so the fill runs inside it.
            If IsNothing(client.genericTransaction) Then
                Try
                    client.Connection_Close()
                Catch : End Try
                client.Connection_InitializeLifetimeService()
            End If

            ' sqlStatement is passed ByRef, so the text set on the command below is the rewritten
            ' one, and that text is also what throwSql reports.
            setParameters(sqlStatement, parameters)

            client.Command_CommandText = sqlStatement

            Try
                ' The table is removed again just before Fill, because Fill merges rows into an
                ' existing table of the same name instead of replacing it.
                removeDatasetTable(tableName)
                client.DataAdapter_Fill(defaultDataset, tableName)
            Catch sql As Exception
                throwSql(sqlStatement, sql)
            End Try

            client.setNewCommandBuilderAndDataAdapter()
            client.dataAdapter_MissingSchemaAction = MissingSchemaAction.AddWithKey
            Return defaultDataset
        End Function

        ''' <summary>
        ''' Does nothing when the table is absent. A dataSet of Nothing means defaultDataset.
        ''' </summary>
        Public Sub removeDatasetTable(ByVal tableName As String, Optional ByVal dataSet As DataSet = Nothing)
            If IsNothing(dataSet) Then dataSet = defaultDataset
            If dataSet.Tables.Contains(tableName) Then dataSet.Tables.Remove(tableName)
        End Sub

        ''' <summary>
        ''' The open reader is left in client.genericDataReader for the caller to read and close, as
        ''' getSchemaTable does. The connection stays open on success.
        ''' </summary>
        Public Sub setDataReader(ByVal sqlStatement As String, Optional ByVal parameters As Hashtable = Nothing)
            ' Only a Closed or Broken connection is opened. An open one, such as a transaction's,
            ' is reused as it is.
            If client.Connection_State = ConnectionState.Closed Or _
                client.Connection_State = ConnectionState.Broken Then
                Try
                    client.Connection_Open()
                Catch sql As Exception
                    throwSql(sqlStatement, sql)
                End Try
            End If

            setParameters(sqlStatement, parameters)

            client.Command_CommandText = sqlStatement

            Try
                client.genericDataReader = client.Command_ExecuteReader
            Catch sql As Exception
                ' After a failed execute, the connection is closed only when no transaction holds
                ' it, so a running transaction keeps its connection for the caller's rollback.
                If IsNothing(client.genericTransaction) Then client.Connection_Close()
                throwSql(sqlStatement, sql)
            End Try
        End Sub

        ''' <summary>
        ''' The message carries the provider's message and the statement after parameter rewriting.
        ''' It reaches the caller only when showExtendedErrorDescription is True.
        ''' </summary>
        Private Sub throwSql(ByVal sqlStatement As String, ByVal ex As Exception)
            throwError(ex, "Lanranex dataAccess object: An exception has occurred. Details: " + ex.Message.ToString + " SqlStatement: " + sqlStatement)
        End Sub

        ''' <summary>
        ''' Starts over on a fresh client and DataSet. DataSets returned earlier by this instance
        ''' have been cleared and disposed by then.
        ''' </summary>
        Public Function getNewDataSetWithTable(ByVal sqlStatement As String, ByVal tableName As String, Optional ByVal parameters As Hashtable = Nothing) As DataSet
            clearDataSet()
            getNewDataSetWithTable = addTableToDataSet(sqlStatement, tableName, parameters)
        End Function

        ''' <summary>
        ''' Order matters: close releases the store cache, the old DataSet and the client first.
        ''' Only then are a new DataSet and a new client, taken from getNewInstance of the closed
        ''' one, put in place.
        ''' </summary>
        Public Sub clearDataSet()
            close()
            defaultDataset = New DataSet
            client = client.getNewInstance()
        End Sub

#Region "setParameters"
        ''' <summary>
        ''' The dialect's prepareSqlStatement sees the statement before parameters are handled. The
        ''' command's parameter list is cleared even when parameters is Nothing, so values from an
        ''' earlier call are never carried into this statement.
        ''' </summary>
        Private Sub setParameters(ByRef sqlStatement As String, ByRef parameters As Hashtable)
            client.sqlDialect.prepareSqlStatement(sqlStatement)
            client.Command_Parameters_Clear()

            If IsNothing(parameters) Then Exit Sub

            ' Named providers keep one placeholder per key. Other providers get positional
            ' markers, with values added in the order their names occur in the text.
            If client.isNamedParameter Then
                setNamedParameters(sqlStatement, parameters)
            Else
                setNoNamedParameters(sqlStatement, parameters)
            End If
        End Sub

        ''' <summary>
        ''' Orders objects by Len alone, shortest first. Equal lengths compare as equal, so
        ''' Array.Sort may leave them in any order. Callers walk the sorted keys backwards so that
        ''' longer names are handled before shorter ones.
        ''' </summary>
        Private Class stringLengthComparer
            Implements IComparer
            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
                Dim lengthx As Integer = Len(x)
                Dim lengthy As Integer = Len(y)

                If lengthx > lengthy Then
                    Return 1
                ElseIf lengthx < lengthy Then
                    Return -1
                Else
                    Return 0
                End If
            End Function
        End Class

        ''' <summary>
        ''' Rewrites each prefixed key in the SQL to the dialect's query name, or to dbNullValue for
        ''' DBNull, and then binds one command parameter per non-DBNull key under the dialect's
        ''' collection name.
        ''' </summary>
        Private Sub setNamedParameters(ByRef sqlStatement As String, ByRef parameters As Hashtable)
            Dim internalParameters As Hashtable, keyEnumerator As IEnumerator, _
                keysArray() As String, iii As Integer, key As String, _
                qname As String, name As String, _
                keyName As String, keyPurename As String

            client.Command_Parameters_Clear()

            ' The returned keys all carry the prefix, and bare names in the SQL have already been
            ' rewritten to the prefixed form.
            internalParameters = setInternalParameterNames(sqlStatement, parameters)

            keyEnumerator = internalParameters.Keys.GetEnumerator
            Dim iix As Integer = 0
            ReDim keysArray(internalParameters.Keys.Count - 1)
            While keyEnumerator.MoveNext()
                key = keyEnumerator.Current
                keysArray(iix) = key
                iix = iix + 1
            End While

            ' Keys are replaced longest first. With the keys @id and @id2, replacing @id first
            ' would turn @id2 into the query name of id followed by 2, and @id2 would never be
            ' found.
            Array.Sort(keysArray, New stringLengthComparer())

            For iii = keysArray.Length - 1 To 0 Step -1
                keyName = keysArray(iii)
                ' Mid is 1-based, so starting at 1 + parameterPrefix.Length drops exactly that
                ' many leading characters. This relies on each key beginning with parameterPrefix.
                keyPurename = Mid(keyName, 1 + parameterPrefix.Length)
                qname = getParameterQueryName(keyPurename)

                ' For a DBNull value, the placeholder becomes dbNullValue text here, and the loop
                ' below adds no parameter for it, so the text and the parameter list stay in step.
                If replaceDbNull Then
                    If IsDBNull(internalParameters(keyName)) Then
                        ' VB Replace compares in binary mode by default, so a placeholder is found
                        ' only when it matches the key's letter case exactly.
                        sqlStatement = Replace(sqlStatement, keyName, dbNullValue)
                    Else
                        sqlStatement = Replace(sqlStatement, keyName, qname)
                    End If
                Else
                    sqlStatement = Replace(sqlStatement, keyName, qname)
                End If
            Next

            ' Binding follows the Hashtable's own key order, which does not matter here because
            ' parameters are matched by name.
            keyEnumerator = internalParameters.Keys.GetEnumerator
            While keyEnumerator.MoveNext()
                key = keyEnumerator.Current
                keyName = key
                keyPurename = Mid(keyName, 1 + parameterPrefix.Length)
                name = getParameterCollectionName(keyPurename)
                If replaceDbNull Then
                    If Not IsDBNull(internalParameters(key)) Then
                        client.Command_Parameters_Add(name, internalParameters(key))
                    End If
                Else
                    client.Command_Parameters_Add(name, internalParameters(key))
                End If
            End While

        End Sub

        ''' <summary>
        ''' Builds a new Hashtable in which every key carries the prefix, and the input table is
        ''' left unchanged. Keys already starting with getParameterName("") are copied as they are.
        ''' Others are renamed through getParameterName, and their bare uses in sqlStatement (ByRef)
        ''' are rewritten. A bare key and the prefixed name made from it cannot both be given,
        ''' because Add throws on the second.
        ''' </summary>
        Private Function setInternalParameterNames(ByRef sqlStatement As String, ByVal parameters As Hashtable) As Hashtable
            Dim keyEnumerator As IEnumerator, key As String, _
                keysArray() As String, iii As Integer, keyName As String, newName As String

            setInternalParameterNames = New Hashtable

            keyEnumerator = parameters.Keys.GetEnumerator
            Dim iix As Integer = 0
            ReDim keysArray(parameters.Keys.Count - 1)

            While keyEnumerator.MoveNext()
                key = keyEnumerator.Current
                keysArray(iix) = key
                iix = iix + 1
            End While

            Array.Sort(keysArray, New stringLengthComparer())

            For iii = keysArray.Length - 1 To 0 Step -1
                keyName = keysArray(iii)
                If Not keyName.StartsWith(getParameterName("")) Then
                    newName = getParameterName(keyName)
                    setInternalParameterNames.Add(newName, parameters(keyName))
                    ' The key is escaped, so regex characters in it match literally. The
                    ' lookarounds match only whole names not preceded by @ or a word character.
                    ' Example: for the key id in "a=@id or b=id2 or c=id", only the last id is
                    ' rewritten.
                    sqlStatement = RegularExpressions.Regex.Replace(sqlStatement, "(?<![\w@])" + RegularExpressions.Regex.Escape(keyName) + "(?!\w)", newName)
                Else
                    setInternalParameterNames.Add(keyName, parameters(keyName))
                End If
            Next

        End Function

        ''' <summary>
        ''' Used for providers with positional parameters. The statement is scanned left to right,
        ''' and each occurrence of a known prefixed name binds one parameter, so a value used twice
        ''' in the text is bound twice, in text order. Afterwards, each prefixed name is replaced by
        ''' the dialect's positional marker, or by dbNullValue for DBNull.
        ''' </summary>
        Private Sub setNoNamedParameters(ByRef sqlStatement As String, ByRef parameters As Hashtable)
            Dim parameterName As String, parameterSyntax As String, newParameterName As String
            Dim charCounter As Integer, charCount As Integer, charPosition As Integer
            Dim internalParameters As Hashtable, parameterKey As String, tmpHashTable As Hashtable
            Dim isFound As Boolean, parameterLength As Integer, newParameters As ArrayList
            Dim newParameterCount As Integer, parameterKeys() As String

            client.Command_Parameters_Clear()
            internalParameters = setInternalParameterNames(sqlStatement, parameters)

            tmpHashTable = New Hashtable
            newParameters = New ArrayList

            isFound = False

            charCount = Len(sqlStatement)
            For charCounter = 1 To charCount
                parameterSyntax = functions.getParameterName("")
                If Mid(sqlStatement, charCounter, parameterSyntax.Length) = parameterSyntax Then
                    For charPosition = charCounter To charCount
                        parameterName = Mid(sqlStatement, charPosition, 1)

                        ' A name ends at the first character after its start that is not a letter,
                        ' digit, _ or @, or else at the statement's last character. Example: with
                        ' a name starting at position 10 in a 14-character statement and running
                        ' to the end, parameterLength is 4, then 5 after the line below, covering
                        ' positions 10 to 14.
                        If charPosition > charCounter And _
                            (Not (Char.IsLetterOrDigit(parameterName, 0) Or parameterName = "_" Or parameterName = "@") Or charPosition = charCount) Then

                            parameterLength = charPosition - charCounter
                            If charPosition = charCount And (Char.IsLetterOrDigit(parameterName, 0) Or parameterName = "_" Or parameterName = "@") Then parameterLength = parameterLength + 1

                            parameterKey = Mid(sqlStatement, charCounter, parameterLength)
                            ' Names that are not in internalParameters are left in the SQL as
                            ' written, and no parameter is bound for them.
                            If internalParameters.ContainsKey(parameterKey) Then
                                ' Each occurrence gets its own key in tmpHashTable. Example: id
                                ' used three times becomes id, id_1 and id_2, each bound as a
                                ' separate parameter.
                                newParameterName = getUniqueKey(Mid(parameterKey, 1 + parameterSyntax.Length), tmpHashTable)
                                tmpHashTable.Add(newParameterName, internalParameters(parameterKey))

                                If replaceDbNull Then
                                    If Not IsDBNull(internalParameters(parameterKey)) Then
                                        client.Command_Parameters_Add(newParameterName, internalParameters(parameterKey))
                                    End If
                                Else
                                    client.Command_Parameters_Add(newParameterName, internalParameters(parameterKey))
                                End If

                                isFound = True
                            End If
                            ' The inner scan stops at the first name boundary. The outer loop
                            ' moves on one character at a time, but a new name starts only where
                            ' the prefix text occurs again.
                            Exit For
                        End If
                    Next
                End If
            Next

            If isFound Then
                ReDim parameterKeys(tmpHashTable.Keys.Count - 1)
                newParameterCount = 0
                For Each parameterKey In tmpHashTable.Keys
                    parameterKeys(newParameterCount) = parameterKey
                    newParameterCount = newParameterCount + 1
                Next

                ' Sorted by length and replaced longest first, for the same reason as in
                ' setNamedParameters.
                System.Array.Sort(parameterKeys, New stringLengthComparer())

                For newParameterCount = parameterKeys.Length - 1 To 0 Step -1
                    If replaceDbNull Then
                        If IsDBNull(tmpHashTable(parameterKeys(newParameterCount))) Then
                            sqlStatement = Replace(sqlStatement, functions.getParameterName(parameterKeys(newParameterCount)), dbNullValue)
                        Else
                            ' parameterQueryFormat is inserted as it stands, without
                            ' String.Format, as the marker for each positional parameter.
                            sqlStatement = Replace(sqlStatement, functions.getParameterName(parameterKeys(newParameterCount)), client.sqlDialect.parameterQueryFormat)
                        End If
                    Else
                        sqlStatement = Replace(sqlStatement, functions.getParameterName(parameterKeys(newParameterCount)), client.sqlDialect.parameterQueryFormat)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Returns key when it is free, else the first of key_1, key_2 and so on that hashTable
        ''' lacks. If key through key_9998 are all taken, key_9999 is returned without being
        ''' checked.
        ''' </summary>
        Private Function getUniqueKey(ByVal key As String, ByVal hashTable As Hashtable) As String
            Dim uniqueName As String, dbParameterCount As Integer
            uniqueName = key
            For dbParameterCount = 1 To 9999
                If Not hashTable.ContainsKey(uniqueName) Then Exit For
                uniqueName = key + "_" + Convert.ToString(dbParameterCount)
            Next
            getUniqueKey = uniqueName
        End Function

#End Region

#Region "table schema"

        ''' <summary>
        ''' Reads column metadata without fetching rows: the WHERE (1 = 0) select opens a reader
        ''' whose GetSchemaTable gives one row per column. The table is renamed to dbTableName,
        ''' which is the name the schema cache matches on.
        ''' </summary>
        Public Function getSchemaTable(ByVal dbTableName As String) As DataTable
            Dim schemaTable As DataTable, sqlStatement As String

            sqlStatement = "SELECT * FROM " + dbTableName + " WHERE (1 = 0)"
            setDataReader(sqlStatement)
            schemaTable = client.DataReader_GetSchemaTable()
            schemaTable.TableName = dbTableName
            client.DataReader_Close()
            ' The connection is closed and disposed only when
            ' client.transactionIsConnectionNothing is True. Otherwise it is left as setDataReader
            ' opened it.
            If client.transactionIsConnectionNothing Then
                client.Connection_Close()
                client.Connection_Dispose()
            End If

            Return schemaTable
        End Function

#End Region

#Region "hashTable"

        ''' <summary>
        ''' Any exception from getSchemaTable, such as one for a table that does not exist, counts
        ''' as False. This check reads the schema directly and does not use the shared cache.
        ''' </summary>
        Public Function isDbTableExists(ByVal tableName As String) As Boolean
            Dim dt As DataTable = Nothing

            Try
                dt = getSchemaTable(tableName).Copy
            Catch

            End Try

            If IsNothing(dt) Then Return False

            Return True
        End Function

        ''' <summary>
        ''' close releases the store cache, the default DataSet and the client before Finalize is
        ''' called.
        ''' </summary>
        Public Sub dispose()
            close()
            Me.Finalize()
        End Sub

        ''' <summary>
        ''' Maps column 0 to column 1 of each row, so the statement must return at least two
        ''' columns. On a duplicate key, the first row wins. The fixed name tmpHashtable means the
        ''' result table stays in defaultDataset until the next call replaces it.
        ''' </summary>
        Public Function getHashTable(ByVal sqlStatement As String) As Hashtable
            Dim lastRow As Integer, recNo As Integer, hashTable As Hashtable, dt As DataTable

            hashTable = New Hashtable
            Dim dataTableName As String = "tmpHashtable"
            removeDatasetTable(dataTableName)

            dt = fillDataSet(sqlStatement, dataTableName).Tables(dataTableName)

            lastRow = dt.Rows.Count - 1
            SyncLock hashTable
                For recNo = 0 To lastRow
                    If Not hashTable.ContainsKey(dt.Rows(recNo)(0)) Then hashTable.Add(dt.Rows(recNo)(0), dt.Rows(recNo)(1))
                Next
            End SyncLock

            Return hashTable
        End Function

        ''' <summary>
        ''' Collects column 0 of every row in result order. It shares the tmpHashtable name with
        ''' getHashTable, so each call replaces the other's table.
        ''' </summary>
        Public Function getArrayList(ByVal sqlStatement As String) As ArrayList
            Dim lastRow As Integer, recNo As Integer, dt As DataTable, arrayList As New ArrayList()

            Dim dataTableName As String = "tmpHashtable"
            removeDatasetTable(dataTableName)

            dt = fillDataSet(sqlStatement, dataTableName).Tables(dataTableName)

            lastRow = dt.Rows.Count - 1
            SyncLock arrayList
                For recNo = 0 To lastRow
                    arrayList.Add(dt.Rows(recNo)(0))
                Next
            End SyncLock

            Return arrayList
        End Function

        ''' <summary>
        ''' Builds "select key, value from table", with " where " and the filter added only when the
        ''' trimmed filter is not empty. The filter text is appended as written.
        ''' </summary>
        Public Function getHashTable(ByVal dbTableName As String, ByVal fieldNameAsKey As String, ByVal fieldNameAsValue As String, ByVal filter As String) As Hashtable
            Dim sqlStatement As String
            sqlStatement = " select " + fieldNameAsKey + ", " + fieldNameAsValue + " from " + dbTableName
            If Trim(filter) <> "" Then
                sqlStatement = sqlStatement + " where " + filter
            End If

            Return getHashTable(sqlStatement)
        End Function

#End Region

        ''' <summary>
        ''' Opens the connection only when it is Closed or Broken, and the Finally closes it only in
        ''' that case, so a connection held by a transaction stays open. Errors from opening,
        ''' rewriting or executing all go through throwSql.
        ''' </summary>
        Public Sub executeSQL(ByVal sqlStatement As String, Optional ByVal parameters As Hashtable = Nothing)
            Dim isConnOpened As Boolean = False
            Try
                If Not (client.Connection_State = ConnectionState.Closed) And _
                    Not (client.Connection_State = ConnectionState.Broken) Then
                    isConnOpened = True
                Else
                    client.Connection_Open()
                End If

                setParameters(sqlStatement, parameters)
                client.Command_CommandText = sqlStatement

                client.Command_ExecuteNonQuery()
            Catch sql As Exception
                throwSql(sqlStatement, sql)
            Finally
                If Not isConnOpened Then client.Connection_Close()
            End Try
        End Sub

        ''' <summary>
        ''' Splits a script with getSqlSatements and runs each non-blank piece without parameters,
        ''' one executeSQL per piece. With stopOnError True, the first failure propagates and later
        ''' pieces do not run. With False, each failure is swallowed and the next piece still runs.
        ''' </summary>
        Public Sub executeSQL(ByVal sqlStatements As String, ByVal stopOnError As Boolean)
            Dim iii As Integer
            Dim splitedSqlStatements() As String

            splitedSqlStatements = getSqlSatements(sqlStatements)
            For iii = 0 To splitedSqlStatements.Length - 1
                If Trim(SKYPECHATREMOVE.functions.toStr(splitedSqlStatements(iii))) <> "" Then
                    If stopOnError Then
                        executeSQL(splitedSqlStatements(iii))
                    Else
                        Try
                            executeSQL(splitedSqlStatements(iii))
                        Catch ex As Exception

                        End Try
                    End If
                End If
            Next
        End Sub

        Public Function getSqlSatements(ByVal sqlStatements As String) As String()
            Dim text As String, marker As String
            text = sqlStatements
            marker = vbNullChar

            ' vbNullChar is used below as the split marker, so any already in the text is removed
            ' first. A GO only splits when it is followed by CR LF, and case is ignored.
            text = SKYPECHATREMOVE.functions.toStr(Replace(text, marker, ""))
            text = SKYPECHATREMOVE.functions.toStr(Replace(text, " GO" + vbCrLf, marker, , , CompareMethod.Text))
            ' Example: "a" CR LF "GO" CR LF "b" has no space before GO, so the line above leaves
            ' it alone, and this line turns it into a marker, giving the pieces "a" and "b". A GO
            ' at the very end with no CR LF after it stays in the last piece.
            text = SKYPECHATREMOVE.functions.toStr(Replace(text, vbCrLf + "GO" + vbCrLf, marker, , , CompareMethod.Text))
            text = SKYPECHATREMOVE.functions.toStr(Replace(text, ";GO" + vbCrLf, marker, , , CompareMethod.Text))

            ' Empty pieces are possible, for example when the script ends with a delimiter.
            ' executeSQL skips them as blank.
            Return SKYPECHATREMOVE.functions.toStr(text).Split(marker)
        End Function

        ''' <summary>
        ''' Gives the CR LF GO CR LF form, one of the three forms getSqlSatements splits on, so
        ''' pieces joined with it split apart again at those points.
        ''' </summary>
        Public ReadOnly Property getSqlStatementDelimiter() As String
            Get
                Return vbCrLf + "GO" + vbCrLf
            End Get
        End Property

        ''' <summary>
        ''' Opens the connection only when it is Closed or Broken, and closes it again only then.
        ''' Opening and parameter rewriting happen before the Try, so their errors reach the caller
        ''' without passing through throwSql.
        ''' </summary>
        Public Function executeScalar(ByVal sqlStatement As String, Optional ByVal parameters As Hashtable = Nothing) As Object
            Dim isConnOpened As Boolean = False, retVal As Object
            If Not (client.Connection_State = ConnectionState.Closed) And _
                Not (client.Connection_State = ConnectionState.Broken) Then
                isConnOpened = True
            Else
                client.Connection_Open()
            End If

            ' retVal is replaced by the command's result on success. On failure, throwSql always
            ' throws, so this placeholder object is never returned.
            retVal = New Object

            setParameters(sqlStatement, parameters)
            client.Command_CommandText = sqlStatement

            Try
                retVal = client.Command_ExecuteScalar()
            Catch sql As Exception
                throwSql(sqlStatement, sql)
            Finally
                If Not isConnOpened Then client.Connection_Close()
            End Try

            Return retVal
        End Function

#Region "other externals"
        ''' <summary>
        ''' The store cache is cleared, defaultDataset is cleared and disposed, and the client is
        ''' closed. Both fields stay assigned, which is why clearDataSet replaces them after calling
        ''' this.
        ''' </summary>
        Public Sub close()
            store.clear()
            If Not IsNothing(defaultDataset) Then defaultDataset.Clear()
            If Not IsNothing(defaultDataset) Then defaultDataset.Dispose()
            If Not IsNothing(client) Then client.close()
        End Sub

        ''' <summary>
        ''' Without a name, a free generated name is used. The table stays in defaultDataset, so
        ''' each unnamed call takes the next generated name.
        ''' </summary>
        Public Function getDataTable(ByVal sql As String, Optional ByVal tableName As String = "", Optional ByVal parameters As Hashtable = Nothing) As DataTable
            If tableName = "" Then tableName = generatedTableName()
            addTableToDataSet(sql, tableName, parameters)
            Return defaultDataset.Tables(tableName)
        End Function

        ''' <summary>
        ''' Tries names ending _1 to _1000 built from Me.ToString and returns the first one the
        ''' DataSet lacks. It returns Nothing once all 1000 are taken. Example: with _1 and _2
        ''' present, the third pass returns the name ending _3.
        ''' </summary>
        Public Function generatedTableName(Optional ByVal tableNamePrefix As String = Nothing, Optional ByVal dataSet As DataSet = Nothing) As String
            Dim counter As Integer, tableName As String

            If IsNothing(dataSet) Then dataSet = defaultDataset

            For counter = 1 To 1000
                tableName = "class_" + Me.ToString() + "_generated_tableName_" + Convert.ToString(counter)

                If Not dataSet.Tables.Contains(tableName) Then
                    Return tableName
                End If
            Next

            Return Nothing
        End Function

#End Region

#Region "updateRecord and sub families"
        Public Sub updateRecord(ByVal id As Long, ByVal idFieldName As String, ByVal tableName As String, ByVal fieldValue As Hashtable)
            updateRecord(id, idFieldName, tableName, fieldValue, False)
        End Sub

        ''' <summary>
        ''' Wraps the single id and hashtable in one-element arrays. With isIdReturned False no
        ''' Return runs, so the function gives 0, the default for Long.
        ''' </summary>
        Public Function updateRecord(ByVal id As Long, ByVal idFieldName As String, ByVal tableName As String, ByVal fieldValue As Hashtable, ByVal isIdReturned As Boolean) As Long
            Dim ids(0) As Long, fieldValues(0) As Hashtable, retval() As Long

            ids(0) = id
            fieldValues(0) = fieldValue

            If isIdReturned Then
                retval = updateRecord(ids, idFieldName, tableName, fieldValues, isIdReturned)
                Return retval(0)
            Else
                updateRecord(ids, idFieldName, tableName, fieldValues, isIdReturned)
            End If
        End Function

        Public Sub updateRecord(ByVal ids As ArrayList, ByVal idFieldName As String, ByVal tableName As String, ByVal fieldValues As ArrayList)
            updateRecord(ids, idFieldName, tableName, fieldValues, False)
        End Sub

        ''' <summary>
        ''' Both lists must have the same count, or an exception is thrown. Each id goes through
        ''' CLng, and each fieldValues entry must be a Hashtable. The ids are returned as an
        ''' ArrayList only when isIdReturned is True; otherwise the result is Nothing.
        ''' </summary>
        Public Function updateRecord(ByVal ids As ArrayList, ByVal idFieldName As String, ByVal tableName As String, ByVal fieldValues As ArrayList, ByVal isIdReturned As Boolean) As ArrayList
            If ids.Count <> fieldValues.Count Then Throw New Exception("Torrador: UpdateRecord object error. Length of ids array is not the same the length if fieldValues array")

            Dim ilist As Integer, iid() As Long, ihashs() As Hashtable, retList As New ArrayList, retval() As Long

            ReDim iid(ids.Count - 1)
            ReDim ihashs(ids.Count - 1)

            For ilist = 0 To ids.Count - 1
                iid(ilist) = CLng(ids(ilist))
                ihashs(ilist) = fieldValues(ilist)
            Next

            If isIdReturned Then
                retval = updateRecord(iid, idFieldName, tableName, ihashs, isIdReturned)
                For ilist = 0 To ids.Count - 1
                    retList.Add(retval(ilist))
                Next
                Return retList
            Else
                updateRecord(iid, idFieldName, tableName, ihashs)
            End If

            Return Nothing
        End Function


        Public Sub updateRecord(ByVal ids() As Long, ByVal idFieldName As String, ByVal tableName As String, ByVal fieldValues() As Hashtable)
            updateRecord(ids, idFieldName, tableName, fieldValues, False)
        End Sub

        ''' <summary>
        ''' Both paths take the same arguments and return one Long per record, in the order of ids.
        ''' </summary>
        Public Function updateRecord(ByVal ids() As Long, ByVal idFieldName As String, ByVal tableName As String, ByVal fieldValues() As Hashtable, ByVal isIdReturned As Boolean) As Long()
            If Not alternativeUpdate Then
                Return basic_updateRecord(ids, idFieldName, tableName, fieldValues, isIdReturned)
            Else
                Return alternative_updateRecord(ids, idFieldName, tableName, fieldValues, isIdReturned)
            End If
        End Function

        ''' <summary>
        ''' An id equal to newRecordId (-1) means insert; any other id updates the row with that id.
        ''' Field names are lowercased here and put back into their real case from the cached schema
        ''' when the SQL is built.
        ''' </summary>
        Private Function basic_updateRecord(ByVal ids() As Long, ByVal idFieldName As String, ByVal tableName As String, ByVal fieldValues() As Hashtable, ByVal isIdReturned As Boolean) As Long()
            Dim columnName As String, counter As Integer, tableColumns As ArrayList, fld As Hashtable, _
               givenFields As Hashtable, keyEnumerator As IEnumerator, key As String, id As Long, isOnlyInserted As Boolean, _
               isInsert As Boolean, newRecordId As Integer, sql As String, rowIds() As Long, tableScripts As String, _
               parameters As Hashtable, columnsSql As StringBuilder, valuesSql As StringBuilder, isParameters As Boolean, isFirstColumn As Boolean, _
               parameterName As String, transIsCreated As Boolean = False, fieldName As String, iii As Integer
            Dim updateId As String, idTableName As String, newValue As Object
            Dim ex As Exception

            ReDim rowIds(ids.Length - 1)

            ' Besides being passed to the dialect, updateId serves only as the base of the
            ' identity result table name, updateId + "__ID", in defaultDataset.
            updateId = "updateRecord_" + Convert.ToString(defaultDataset.Tables.Count) + "_for_table_" + tableName
            tableColumns = New ArrayList

            isOnlyInserted = True
            isInsert = False
            newRecordId = -1

            client.sqlDialect.prepareSqlStatement(updateId)
            client.sqlDialect.prepareSqlStatement(tableName)

            If ids.Length <> fieldValues.Length Then Throw New Exception("Lanranex dataAccess.updateRecord error: Length of ids array is not the same the length if fieldValues array")

            ' An empty identity query from the dialect turns id return off, so inserted records
            ' then report -1.
            If toStr(client.sqlDialect.getIdentitySelectSQL) = "" Then isIdReturned = False
            'get table column counts and insert if  neede
            For iii = 0 To ids.Length - 1
                ' First pass: each record's field names are lowercased into a new Hashtable, which
                ' replaces that element of the caller's fieldValues array. The union of all names
                ' goes into tableColumns in first-seen order. Two keys differing only in case,
                ' such as Name and name, make fld.Add throw.
                fld = New Hashtable
                givenFields = fieldValues(iii)
                If IsNothing(fieldValues(iii)) Then Throw New Exception("Lanranex dataAccess.updateRecord error: fieldValues object is nothing!")
                keyEnumerator = givenFields.Keys.GetEnumerator

                While keyEnumerator.MoveNext
                    key = keyEnumerator.Current
                    fieldName = key.ToString.ToLower
                    If Not tableColumns.Contains(fieldName) Then tableColumns.Add(fieldName)

                    newValue = givenFields(key)
                    If convertNothingToDBNullOnUpdate Then
                        If IsNothing(newValue) Then newValue = DBNull.Value
                    End If
                    fld.Add(fieldName, newValue)
                End While
                fieldValues(iii) = fld

                ' This runs before the current id is classified, so it throws only for a record
                ' that comes after an insert, and only when a transaction is active or an id is
                ' wanted. Example: ids {-1, 5} with isIdReturned True throw at index 1, while {5,
                ' -1} pass.
                If isInsert And (Not IsNothing(client.genericTransaction) Or isIdReturned) Then Throw New Exception("Lanranex dataAccess object: An exception has occurred. Details: updateRecord can't insert more then one record at once when inserted id is required!")
                If ids(iii) = newRecordId Then
                    isInsert = True
                Else
                    isOnlyInserted = False
                End If
            Next

            ' The id column joins tableColumns, but it is written only for records whose own
            ' hashtable contains it.
            If Not tableColumns.Contains(idFieldName.ToLower) Then
                tableColumns.Add(idFieldName.ToLower)
            End If

            ' A transaction is begun here for an insert whose id is wanted, so the insert and the
            ' identity select that follows share one transaction. It is begun when none exists or
            ' when client.transactionIsConnectionNothing is True.
            If isInsert And isIdReturned Then
                If IsNothing(client.genericTransaction) Then
                    transactionBegin()
                    transIsCreated = True
                ElseIf client.transactionIsConnectionNothing() Then
                    transactionBegin()
                    transIsCreated = True
                End If
            End If

            Try
                For iii = 0 To ids.Length - 1
                    id = ids(iii)
                    fld = fieldValues(iii)
                    columnsSql = New System.Text.StringBuilder
                    valuesSql = New StringBuilder
                    tableScripts = ""
                    isOnlyInserted = False

                    ' A new record with no fields, or with only the id field, sets isOnlyInserted.
                    ' tableScripts then stays empty, so no statement runs for it, and the id logic
                    ' below still runs.
                    If IsNothing(fieldValues(iii)) And id = newRecordId Then
                        isOnlyInserted = True
                    ElseIf fieldValues(iii).Keys.Count = 1 And id = newRecordId And fieldValues(iii).ContainsKey(idFieldName) Then
                        isOnlyInserted = True
                    End If

                    parameters = New Hashtable
                    If Not isOnlyInserted Then
                        isFirstColumn = True
                        parameterName = ""
                        ' Columns are walked in tableColumns order, and a column absent from this
                        ' record is skipped. The parameter name comes from the column's index, so
                        ' it is unique within one statement.
                        For counter = 0 To tableColumns.Count - 1
                            parameterName = "slq__prnam_" + counter.ToString
                            columnName = tableColumns(counter)
                            If fld.ContainsKey(columnName) Then
                                parameterName = getParameterName(parameterName)

                                ' When addAsParameter returns False, the value is written into the
                                ' SQL as literal text from convertValueToString instead of a
                                ' parameter name.
                                isParameters = addAsParameter(fld(columnName))
                                If isParameters Then parameters.Add(parameterName, fld(columnName))

                                ' isFirstColumn is True only before the first column written. A
                                ' comma goes before every later column in both the column list and
                                ' the values list.
                                If Not isFirstColumn Then columnsSql.Append(",")

                                If id = newRecordId Then
                                    If Not isFirstColumn Then valuesSql.Append(",")

                                    columnsSql.Append(rightCaseColumnName(columnName, tableName))
                                    If isParameters Then
                                        valuesSql.Append(parameterName)
                                    Else
                                        valuesSql.Append(convertValueToString(fld(columnName)))
                                    End If
                                Else
                                    columnsSql.Append(rightCaseColumnName(columnName, tableName))
                                    columnsSql.Append("=")
                                    If isParameters Then
                                        columnsSql.Append(parameterName)
                                    Else
                                        columnsSql.Append(convertValueToString(fld(columnName)))
                                    End If
                                End If

                                isFirstColumn = False
                            End If
                        Next
                        ' Example: updating id 5 with bound fields name and age gives "UPDATE t
                        ' SET Name=P0,Age=P1 WHERE Id=5", with P0 being
                        ' getParameterName("slq__prnam_0"). Column case comes from
                        ' rightCaseColumnName.
                        If id = newRecordId Then
                            tableScripts = "INSERT INTO {0} ({1}) VALUES ({2})"
                            tableScripts = String.Format(tableScripts, tableName, columnsSql.ToString, valuesSql.ToString)
                        Else
                            tableScripts = "UPDATE {0} SET {1} WHERE {2}"
                            tableScripts = String.Format(tableScripts, tableName, columnsSql.ToString, rightCaseColumnName(idFieldName, tableName) + "=" + Convert.ToString(id))
                        End If
                    End If

                    client.sqlDialect.prepareSqlStatement(tableScripts)
                    ' Records flagged as isOnlyInserted leave tableScripts empty and are skipped
                    ' here. executeSQL keeps a transaction's connection open.
                    If Not isEmpty(tableScripts) Then
                        executeSQL(tableScripts, parameters)
                    End If

                    ' Result per record: the id itself for an update; for an insert, the identity
                    ' read right after it, or -1 when no id is wanted or the read fails.
                    If isInsert Then
                        If id = newRecordId Then
                            If isIdReturned Then
                                Try
                                    idTableName = updateId + "__ID"
                                    ' The dialect's identity query gets the table name and the id
                                    ' field through plain text replacement of {0} and {1}, not
                                    ' through String.Format.
                                    sql = Replace(Replace(client.sqlDialect.getIdentitySelectSQL, "{0}", tableName), "{1}", idFieldName)
                                    client.sqlDialect.prepareSqlStatement(tableScripts)
                                    fillDataSet(sql, idTableName)
                                    ' The first cell of the first row is taken as the new id. Any
                                    ' failure here, such as an empty result, gives -1 instead of
                                    ' stopping the batch.
                                    rowIds(iii) = CLng(defaultDataset.Tables(idTableName).Rows(0)(0))
                                Catch ex
                                    rowIds(iii) = -1
                                End Try
                            Else
                                rowIds(iii) = -1
                            End If
                        Else
                            rowIds(iii) = id
                        End If
                    Else
                        rowIds(iii) = id
                    End If
                Next

                If transIsCreated Then transactionCommit()

            Catch ex
                ' Only a transaction begun here is rolled back; a caller's transaction is left to
                ' the caller. The error continues as a new Exception carrying only the message.
                If transIsCreated Then transactionRollback()
                Throw New Exception("Lanranex dataAccess.basic_updateRecord error: " + ex.Message.ToString)
            End Try

            Return rowIds
        End Function

        ''' <summary>
        ''' Produces literal SQL text for values that addAsParameter refused. A DateTime is
        ''' converted from the caller's culture to the dialect's database LCID with format "d", and
        ''' numbers are converted between the same LCIDs. Other types give Nothing, and appending
        ''' Nothing adds no text. value is never Nothing here, because addAsParameter returns True
        ''' for Nothing.
        ''' </summary>
        Private Function convertValueToString(ByVal value As Object) As String
            Dim callerLCID As Integer = System.Threading.Thread.CurrentThread.CurrentCulture.LCID

            If value.GetType Is GetType(DateTime) Then
                'dateformat
                Return convertDateToCultureString(value, callerLCID, client.sqlDialect.databaseLanguageLCID, "d")
            ElseIf isNumberType(value) Then
                'numeric
                Return convertNumberToCultureString(value, callerLCID, client.sqlDialect.databaseLanguageLCID)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Returns False, meaning write as text, only for a DateTime when datetimeQueryValue is
        ''' asString, or a number when numericQueryValue is asString. Nothing, DBNull and other
        ''' types are bound as parameters, and an exception during the checks also gives True.
        ''' </summary>
        Private Function addAsParameter(ByVal obj As Object) As Boolean
            If Not IsNothing(obj) Then
                Try
                    If (client.sqlDialect.datetimeQueryValue = sqlDialect.sqlQueryValue.asString) And (obj.GetType Is GetType(DateTime)) Then
                        Return False
                    End If
                    If (client.sqlDialect.numericQueryValue = sqlDialect.sqlQueryValue.asString) And (isNumberType(obj)) Then
                        Return False
                    End If

                Catch ex As Exception

                End Try
            End If

            Return True
        End Function

        ''' <summary>
        ''' Does the same job through the data adapter. It loads the existing rows of the non-insert
        ''' ids with only the touched columns, changes them in memory, adds new rows for inserts,
        ''' and writes everything back with updateDataSet.
        ''' </summary>
        Private Function alternative_updateRecord(ByVal ids() As Long, ByVal idFieldName As String, ByVal tableName As String, ByVal fieldValues() As Hashtable, ByVal isIdReturned As Boolean) As Long()
            Dim columnName As String, counter As Integer, tableColumns As ArrayList, fld As Hashtable, _
               givenFields As Hashtable, keyEnumerator As IEnumerator, key As String, id As Long, isOnlyInserted As Boolean, _
               isInsert As Boolean, newRecordId As Integer, rowIds() As Long, myDataTable As DataTable, _
               transIsCreated As Boolean = False, isIdOk As Boolean, _
               columnList As String, myRow As Object(), rowSql As String, newValue As Object, fieldName As String
            Dim updateId As String, idTableName As String, iii As Integer
            Dim ex As Exception
            Dim originalSqlWhere As String

            ReDim rowIds(ids.Length - 1)

            updateId = "updateRecord_" + Convert.ToString(defaultDataset.Tables.Count) + "_for_table_" + tableName
            tableColumns = New ArrayList

            isOnlyInserted = True
            isInsert = False
            newRecordId = -1
            originalSqlWhere = ""

            client.sqlDialect.prepareSqlStatement(updateId)
            client.sqlDialect.prepareSqlStatement(tableName)

            If toStr(client.sqlDialect.getIdentitySelectSQL) = "" Then isIdReturned = False

            If ids.Length <> fieldValues.Length Then Throw New Exception("Torrador: UpdateRecord object error. Length of ids array is not the same the length if fieldValues array")

            'get table column counts and insert if  neede
            For iii = 0 To ids.Length - 1
                ' Same first pass as basic_updateRecord: names are lowercased into a new Hashtable
                ' that replaces the caller's array element, and their union is collected in
                ' tableColumns.
                fld = New Hashtable
                givenFields = fieldValues(iii)
                keyEnumerator = givenFields.Keys.GetEnumerator

                While keyEnumerator.MoveNext
                    key = keyEnumerator.Current

                    fieldName = key.ToString.ToLower
                    If Not tableColumns.Contains(fieldName) Then tableColumns.Add(fieldName)

                    newValue = givenFields(key)
                    If convertNothingToDBNullOnUpdate Then
                        If IsNothing(newValue) Then newValue = System.Convert.DBNull
                    End If
                    fld.Add(fieldName, newValue)
                End While
                fieldValues(iii) = fld

                ' Same rule as in basic_updateRecord: a record that follows an insert throws when
                ' a transaction is active or an id is wanted.
                If isInsert And (Not IsNothing(client.genericTransaction) Or isIdReturned) Then Throw New Exception("Lanranex dataAccess.alternative_updateRecord error: updateRecord can't insert more then one record at once!")
                If ids(iii) = newRecordId Then
                    isInsert = True
                Else
                    isOnlyInserted = False
                End If
            Next

            isIdOk = True

            ' The id column is added to the select so the loaded rows carry the id that updates
            ' are matched on below.
            If Not tableColumns.Contains(idFieldName.ToLower) Then
                tableColumns.Add(idFieldName.ToLower)
                isIdOk = False
            End If

            columnList = joinArraylist(tableColumns, ", ")

            'get update recordsets from table
            For iii = 0 To ids.Length - 1
                ' Example: ids {-1, 7, 9} with idFieldName ID give "ID=7 or ID=9". The -1 insert
                ' adds nothing to the filter.
                If ids(iii) <> newRecordId Then
                    If originalSqlWhere <> "" Then originalSqlWhere += " or "
                    originalSqlWhere += idFieldName + "=" + Convert.ToString(ids(iii))
                End If
            Next

            ReDim myRow(tableColumns.Count - 1)

            rowSql = "select " + columnList + " from " + tableName + " where "

            ' isOnlyInserted is still True here only when every id is -1. "1=2" then loads just
            ' the table's structure, so new rows can be added to it.
            If isOnlyInserted Then
                rowSql += "1=2"
            Else
                rowSql += originalSqlWhere
            End If

            ' Unlike basic_updateRecord, a transaction is begun only when none exists.
            If IsNothing(client.genericTransaction) And isInsert And isIdReturned Then
                transactionBegin()
                transIsCreated = True
            End If

            Try
                myDataTable = fillDataSet(rowSql, updateId).Tables(updateId)

                For iii = 0 To ids.Length - 1
                    id = ids(iii)
                    fld = fieldValues(iii)
                    isOnlyInserted = False

                    If IsNothing(fieldValues(iii)) And id = newRecordId Then
                        isOnlyInserted = True
                    ElseIf fieldValues(iii).Keys.Count = 1 And id = newRecordId And fieldValues(iii).ContainsKey(idFieldName) Then
                        isOnlyInserted = True
                    End If


                    ' A new record with no fields besides the id still adds a row, which
                    ' updateDataSet later inserts.
                    If isOnlyInserted Then
                        If id = newRecordId Then
                            myRow(0) = Nothing
                            ' LoadDataRow with False leaves the row in the Added state, so the
                            ' adapter's update inserts it. A Nothing entry makes the column take
                            ' its default value.
                            myDataTable.LoadDataRow(myRow, False)
                        End If
                    Else
                        For counter = 0 To tableColumns.Count - 1
                            columnName = tableColumns(counter)
                            If fld.ContainsKey(columnName) Then
                                ' myRow follows tableColumns order, which is also the select's
                                ' column order because columnList was built from tableColumns.
                                myRow(counter) = fld(columnName)
                            Else
                                myRow(counter) = Nothing
                            End If
                        Next

                        If id = newRecordId Then
                            myDataTable.LoadDataRow(myRow, False)
                        Else
                            For counter = 0 To myDataTable.Rows.Count - 1
                                ' Every loaded row is checked against the id. Fields are written
                                ' by their lowercased names, which DataColumnCollection resolves
                                ' case-insensitively when no exact match exists.
                                If CLng(myDataTable.Rows(counter)(idFieldName)) = id Then
                                    For Each key In fld.Keys
                                        myDataTable.Rows(counter)(key) = fld(key)
                                    Next
                                End If
                            Next
                        End If
                    End If

                    If isInsert Then
                        If id = newRecordId Then
                            If isIdReturned Then
                                ' Pending rows are written before the identity select, so the new
                                ' row exists when its id is read.
                                updateDataSet(updateId)

                                idTableName = updateId + "ID"
                                fillDataSet(Replace(Replace(client.sqlDialect.getIdentitySelectSQL, "{0}", tableName), "{1}", idFieldName), idTableName)
                                rowIds(iii) = CLng(defaultDataset.Tables(idTableName).Rows(0)(0))
                            Else
                                rowIds(iii) = -1
                            End If
                        Else
                            rowIds(iii) = id
                        End If
                    Else
                        rowIds(iii) = id
                    End If
                Next

                ' Writes all remaining updates and inserts of the batch in one adapter call.
                updateDataSet(updateId)

                If transIsCreated Then transactionCommit()
            Catch ex
                If transIsCreated Then transactionRollback()
                Throw New Exception("Lanranex dataAccess.alternative_updateRecord error: " + ex.Message.ToString)
            End Try
            Return rowIds
        End Function

#End Region

        Public Function getDatabaseName() As String

            ' Gives "" when the dialect has no database-name query; otherwise it gives the scalar
            ' result as text.
            If Not isEmpty(client.sqlDialect.getDbNameSelectSQL) Then
                Return toStr(executeScalar(client.sqlDialect.getDbNameSelectSQL))
            Else
                Return ""
            End If

        End Function

        ''' <summary>
        ''' Looks columnName up case-insensitively in the cached schema, first in BaseColumnName and
        ''' then in ColumnName, and returns the schema's spelling. Example: firstname with a schema
        ''' column FirstName gives FirstName. Without a match, the input is returned unchanged.
        ''' </summary>
        Private Function rightCaseColumnName(ByVal columnName As String, ByVal tableName As String) As String
            Dim schemaData As DataTable, counter As Integer

            ' The first call for a table may run the schema query; later calls use the shared
            ' cache.
            schemaData = getCachedSchemaData(tableName, False)

            If Not IsNothing(schemaData) Then
                If schemaData.Columns.Contains("BaseColumnName") Then
                    For counter = 0 To schemaData.Rows.Count - 1
                        If LCase(toStr(schemaData.Rows(counter)("BaseColumnName"))) = LCase(toStr(columnName)) Then
                            Return toStr(schemaData.Rows(counter)("BaseColumnName"))
                        End If
                    Next
                End If

                If schemaData.Columns.Contains("ColumnName") Then
                    For counter = 0 To schemaData.Rows.Count - 1
                        If LCase(toStr(schemaData.Rows(counter)("ColumnName"))) = LCase(toStr(columnName)) Then
                            Return toStr(schemaData.Rows(counter)("ColumnName"))
                        End If
                    Next
                End If
            End If

            Return columnName
        End Function

        ''' <summary>
        ''' True whenever client.genericTransaction is set, which transactionBegin does and commit
        ''' and rollback undo.
        ''' </summary>
        Public ReadOnly Property transInProgres() As Boolean
            Get
                If IsNothing(client.genericTransaction) Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property

#Region "tree sql functions"
        ''' <summary>
        ''' Follows a chain of id and parent id columns. The result starts with id, and each value
        ''' findDVfield returns for the current lookup value is added and becomes the next lookup
        ''' value. The walk stops when the value is Nothing or not above 0. Example: if the lookups
        ''' for 5 and 3 give 3 and 1 and the lookup for 1 gives 0, the result is {5, 3, 1}.
        ''' </summary>
        Public Function findParents(ByVal id As Long, ByVal tableName As String, ByVal idColumnName As String, ByVal idRefColumnName As String, _
                Optional ByVal sqlWhere As String = "", Optional ByVal cache As Boolean = False) As ArrayList
            Dim result As New ArrayList, parentField As Object, parentID As Object, columnvalues As New ArrayList, _
                allParentsSql As String, loadRecords As Boolean, table As DataTable

            allParentsSql = "select " + idColumnName + ", " + idRefColumnName + " from " + tableName
            If sqlWhere <> "" Then allParentsSql = allParentsSql + " where " + sqlWhere
            ' The lowercased statement is the cache key, so two calls differing only in letter
            ' case share one cached table. The cache belongs to this instance only.
            Dim cacheKey As String = allParentsSql.ToLower

            table = Nothing
            If cache Then
                If parentsCache.ContainsKey(cacheKey) Then
                    table = parentsCache(cacheKey)
                Else
                    loadRecords = True
                End If
            Else
                loadRecords = True
            End If

            If loadRecords Then
                ' getDataTable leaves this table in defaultDataset under a generated name. It is
                ' sorted by idColumnName before findDVfield searches it.
                table = getDataTable(allParentsSql)
                table.DefaultView.Sort = idColumnName
                If cache Then parentsCache.Add(cacheKey, table)
            End If

            parentID = 0

            result.Add(id)
            columnvalues.Add(id)

            parentField = findDVfield(table, idRefColumnName, columnvalues)
            If Not IsNothing(parentField) Then parentID = CLng(parentField)

            If isEmpty(parentID) Then parentID = 0L

            While CLng(parentID) > 0
                result.Add(parentID)
                columnvalues(0) = parentID
                parentField = findDVfield(table, idRefColumnName, columnvalues)
                If Not IsNothing(parentField) Then
                    parentID = CLng(parentField)
                Else
                    parentID = 0L
                End If
            End While

            Return result
        End Function
#End Region

        ''' <summary>
        ''' Builds a select on idFieldName = id, where id is an Integer here, and returns the values
        ''' of the first row found.
        ''' </summary>
        Public Function getRowValues(ByVal dbTableName As String, ByVal id As Integer, Optional ByVal fieldsList As String = "*", Optional ByVal idFieldName As String = "id") As ArrayList
            Dim sqlStatement As String
            sqlStatement = " select " + fieldsList + " from " + dbTableName + " where " + idFieldName + "=" + CStr(id)
            Return getRowValues(sqlStatement)
        End Function

        ''' <summary>
        ''' Returns the first row's values in column order, or an empty list when the query finds no
        ''' row.
        ''' </summary>
        Public Function getRowValues(ByVal sqlStatement As String) As ArrayList
            Dim ii As Integer, dr As DataRow, arrList As New ArrayList

            dr = getRow(sqlStatement)
            If Not (IsNothing(dr)) Then
                For ii = 0 To dr.ItemArray.Length - 1
                    arrList.Add(dr(ii))
                Next
            End If

            Return arrList
        End Function


        ''' <summary>
        ''' The rows' table is taken out of defaultDataset again, so repeated calls never use up the
        ''' generated table names.
        ''' </summary>
        Public Function getRows(ByVal sqlStatement As String) As DataRowCollection
            Dim myDataTable As DataTable, tableName As String
            tableName = generatedTableName()
            myDataTable = fillDataSet(sqlStatement, tableName).Tables(tableName)
            ' Even after removal from defaultDataset, the returned rows still belong to
            ' myDataTable and stay usable.
            defaultDataset.Tables.Remove(myDataTable)

            Return myDataTable.Rows
        End Function

        ''' <summary>
        ''' rowIdx is 0-based, and each call runs the query again. Example: a result of 2 rows with
        ''' rowIdx 2 gives Nothing.
        ''' </summary>
        Public Function getRow(ByVal sqlStatement As String, Optional ByVal rowIdx As Integer = 0) As DataRow
            Dim rows As DataRowCollection
            rows = getRows(sqlStatement)
            If rows.Count >= rowIdx + 1 Then
                Return rows(rowIdx)
            Else
                Return Nothing
            End If
        End Function

#Region "transactions"

        ''' <summary>
        ''' Begins each transaction on a newly opened connection. A closed or broken one is opened,
        ''' with any error ignored here, and an open one is closed and reopened. The transaction is
        ''' stored in client.genericTransaction, which other methods test in order to keep the
        ''' connection open. It is also set on the generic command, and an error there is ignored.
        ''' </summary>
        Public Sub transactionBegin()
            If client.Connection_State = ConnectionState.Closed Or _
                client.Connection_State = ConnectionState.Broken Then
                Try
                    client.Connection_Open()
                Catch sql As Exception

                End Try
            Else
                Try
                    client.Connection_Close()
                Catch ex As Exception

                End Try
                client.Connection_Open()
            End If

            client.Connection_InitializeLifetimeService()
            client.genericTransaction = client.Connection_BeginTransaction()
            Try
                client.Command_Transaction = client.genericTransaction
            Catch : End Try
        End Sub

        ''' <summary>
        ''' Commit and rollback both close the connection and let the finished transaction go, so
        ''' later calls start again outside the transaction.
        ''' </summary>
        Public Sub transactionCommit()
            client.transaction_Commit()
            client.genericTransaction = Nothing
            client.Connection_Close()
        End Sub

        Public Sub transactionRollback()
            client.transaction_Rollback()
            client.genericTransaction = Nothing
            client.Connection_Close()
        End Sub

        ''' <summary>
        ''' Copies one row. It reads the row by a bound id parameter, takes every column except
        ''' idFieldName under a lowercase name, and then lays newValues over them with lowercased
        ''' keys so they replace copied columns of any case. It inserts the result through
        ''' updateRecord with id -1 and returns the new id.
        ''' </summary>
        Public Function copyTableRow(ByVal tableName As String, ByVal rowID As Long, _
                Optional ByVal idFieldName As String = "ID", Optional ByVal newValues As Hashtable = Nothing) As Long
            Dim ex As Exception, isTransactionCreated As Boolean = False

            ' The read and the insert run in one transaction, which is begun here when none exists
            ' and is committed or rolled back here only in that case.
            If IsNothing(client.genericTransaction) Then
                transactionBegin()
                isTransactionCreated = True
            End If

            Try
                Dim idParameter As String = getParameterName("copyTableRow_id")
                ' Rows(0) throws when no row has that id. That error rolls back a transaction
                ' begun here and is rethrown with its message.
                Dim source As DataRow = getDataTable("SELECT * FROM " + tableName + " WHERE " + idFieldName + "=" + idParameter, "", _
                    New Hashtable From {{idParameter, rowID}}).Rows(0)
                Dim values As New Hashtable, column As DataColumn, key As Object
                For Each column In source.Table.Columns
                    If LCase(column.ColumnName) <> LCase(idFieldName) Then values(LCase(column.ColumnName)) = source(column)
                Next
                If Not IsNothing(newValues) Then
                    For Each key In newValues.Keys
                        values(LCase(toStr(key))) = newValues(key)
                    Next
                End If
                copyTableRow = updateRecord(-1, idFieldName, tableName, values, True)
                If isTransactionCreated Then transactionCommit()
            Catch ex
                If isTransactionCreated Then transactionRollback()
                Throw New Exception("Lanranex dataAccess.copyTableRow error: " + ex.Message.ToString)
            End Try

        End Function

#End Region

        ''' <summary>
        ''' Saves the changes of the named defaultDataset table through the client's data adapter.
        ''' alternative_updateRecord calls it after fillDataSet has run the select for that table.
        ''' </summary>
        Public Sub updateDataSet(ByVal dataSetTable As String)
            client.DataAdapter_Update(defaultDataset, dataSetTable)
        End Sub


        ''' <summary>
        ''' Compares the first column of each schema row, lowercased, with columnName. A miss in the
        ''' cached schema leads to one retry on a fresh read, so a column added since caching is
        ''' found. A miss on the fresh read returns False. With no declared return type, the result
        ''' is an Object holding a Boolean.
        ''' </summary>
        Public Function isDbColumnExists(ByVal tableName As String, ByVal columnName As String, _
            Optional ByVal ignoreCachedSchemas As Boolean = False)
            Dim schemaData As DataTable, i As Integer = 0

            schemaData = getCachedSchemaData(tableName, ignoreCachedSchemas)

            For i = 0 To schemaData.Rows.Count - 1
                If schemaData.Rows(i)(0).ToString.ToLower = columnName.ToLower Then
                    Return True
                End If
            Next

            If Not ignoreCachedSchemas Then
                Return isDbColumnExists(tableName, columnName, True)
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns the value from the schema column named by schemaColumn.ToString. Example:
        ''' AllowDBNull reads the column AllowDBNull of the row for columnName. A miss retries on a
        ''' fresh read, and a second miss ends in throwError, which always throws.
        ''' </summary>
        Public Function getSchemaData(ByVal tableName As String, ByVal columnName As String, ByVal schemaColumn As Data.dataAccess.schemaColumn, _
            Optional ByVal ignoreCachedSchemas As Boolean = False)
            Dim schemaData As DataTable, i As Integer = 0, message As String

            schemaData = getCachedSchemaData(tableName, ignoreCachedSchemas)

            For i = 0 To schemaData.Rows.Count - 1
                If schemaData.Rows(i)(0).ToString.ToLower = columnName.ToLower Then
                    Return schemaData.Rows(i)(schemaColumn.ToString)
                End If
            Next

            If Not ignoreCachedSchemas Then
                Return getSchemaData(tableName, columnName, schemaColumn, True)
            Else
                message = "Lanranex dataAccess.getSchemaData error: There is no valid database table column: " + tableName + "." + columnName + "."
                throwError(New Exception(message), message)
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' The list is shared, so every instance reads schemas again on its next lookup.
        ''' </summary>
        Public Sub clearCachedSchemasData()
            existingSchemasList.Clear()
        End Sub

        ''' <summary>
        ''' Tries the cached schema first and then a fresh read. It returns Nothing when neither
        ''' gives a name.
        ''' </summary>
        Public Function getIdentityColumnName(ByVal tableName As String) As String
            Dim schemaData As DataTable, colName As String

            schemaData = getCachedSchemaData(tableName, False)
            If Not IsNothing(schemaData) Then
                colName = getIdentityColumnName(schemaData)
                If colName <> "" Then Return colName
            End If

            schemaData = getCachedSchemaData(tableName, True)
            If Not IsNothing(schemaData) Then
                colName = getIdentityColumnName(schemaData)
                If colName <> "" Then Return colName
            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Checks in stages from strictest to loosest: auto-increment, unique and key; then
        ''' auto-increment and unique; then unique alone; then auto-increment alone. The first
        ''' matching row of the first matching stage wins. Example: with Code only unique and Id
        ''' only auto-increment, the third stage returns Code before the fourth stage reaches Id.
        ''' </summary>
        Private Function getIdentityColumnName(ByVal schemaTable As DataTable) As String
            Dim ii As Integer

            With schemaTable
                If .Columns.Contains("IsAutoIncrement") And _
                    .Columns.Contains("IsUnique") And _
                    .Columns.Contains("IsKey") Then

                    For ii = 0 To .Rows.Count - 1
                        If toBool(.Rows(ii)("IsAutoIncrement")) And _
                            toBool(.Rows(ii)("IsUnique")) And _
                            toBool(.Rows(ii)("IsKey")) Then

                            Return getSchemaColumnName(.Rows(ii))
                        End If
                    Next

                End If

                If .Columns.Contains("IsAutoIncrement") And _
                    .Columns.Contains("IsUnique") Then

                    For ii = 0 To .Rows.Count - 1
                        If toBool(.Rows(ii)("IsAutoIncrement")) And _
                            toBool(.Rows(ii)("IsUnique")) Then

                            Return getSchemaColumnName(.Rows(ii))
                        End If
                    Next

                End If

                If .Columns.Contains("IsUnique") Then

                    For ii = 0 To .Rows.Count - 1
                        If toBool(.Rows(ii)("IsUnique")) Then

                            Return getSchemaColumnName(.Rows(ii))
                        End If
                    Next

                End If

                If .Columns.Contains("IsAutoIncrement") Then

                    For ii = 0 To .Rows.Count - 1
                        If toBool(.Rows(ii)("IsAutoIncrement")) Then

                            Return getSchemaColumnName(.Rows(ii))
                        End If
                    Next

                End If
            End With

            Return ""
        End Function

        ''' <summary>
        ''' Tries BaseColumnName, then ColumnName, then BaseColumnNamespace, and returns the first
        ''' that is present and not empty. It returns "" when none qualify.
        ''' </summary>
        Private Function getSchemaColumnName(ByVal dr As DataRow) As String
            Dim result As String = ""
            If dr.Table.Columns.Contains("BaseColumnName") Then result = toStr(dr("BaseColumnName"))
            If result <> "" Then Return result
            If dr.Table.Columns.Contains("ColumnName") Then result = toStr(dr("ColumnName"))
            If result <> "" Then Return result
            If dr.Table.Columns.Contains("BaseColumnNamespace") Then result = toStr(dr("BaseColumnNamespace"))
            Return result
        End Function

        ''' <summary>
        ''' Finds the schema by table name, case-insensitively, in the shared list, and the last
        ''' match wins. If the scan throws, for example on an entry that is not a DataTable, the
        ''' whole list is cleared. On a miss or with ignoreCachedSchemas, getSchemaTable reads the
        ''' schema, and it replaces entries of the same name or is added. Errors from that read
        ''' reach the caller.
        ''' </summary>
        Public Function getCachedSchemaData(ByVal tableName As String, ByVal ignoreCachedSchemas As Boolean) As DataTable
            tableName = toStr(tableName)
            Dim schemaData As DataTable = Nothing

            If Not IsNothing(existingSchemasList) Then
                Dim counter As Integer, isReplaced As Boolean

                Try
                    For counter = 0 To existingSchemasList.Count - 1
                        If LCase(toStr(CType(existingSchemasList(counter), DataTable).TableName)) = LCase(tableName) Then
                            schemaData = CType(existingSchemasList(counter), DataTable)
                        End If
                    Next
                Catch ex As Exception
                    clearCachedSchemasData()
                End Try

                If IsNothing(schemaData) Or ignoreCachedSchemas Then
                    schemaData = getSchemaTable(tableName)
                    isReplaced = False
                    For counter = 0 To existingSchemasList.Count - 1
                        If CType(existingSchemasList(counter), DataTable).TableName.ToLower = tableName.ToLower Then
                            existingSchemasList(counter) = schemaData
                            isReplaced = True
                        End If
                    Next
                    If Not isReplaced Then
                        existingSchemasList.Add(schemaData)
                    End If
                End If
            End If

            Return schemaData
        End Function

        ''' <summary>
        ''' Puts the bare name into the dialect's query placeholder format at {0}.
        ''' </summary>
        Private Function getParameterQueryName(ByVal parameterName As String) As String
            Return String.Format(client.sqlDialect.parameterQueryFormat, parameterName)
        End Function

        ''' <summary>
        ''' For named providers, parameterCollectionFormat is used, falling back to the query format
        ''' when it is empty. Other providers get the bare name.
        ''' </summary>
        Private Function getParameterCollectionName(ByVal parameterName As String) As String
            Dim collectionName As String

            If client.isNamedParameter Then
                If isEmpty(client.sqlDialect.parameterCollectionFormat) Then
                    collectionName = String.Format(client.sqlDialect.parameterQueryFormat, parameterName)
                Else
                    collectionName = String.Format(client.sqlDialect.parameterCollectionFormat, parameterName)
                End If
            Else
                collectionName = parameterName
            End If

            Return collectionName
        End Function

        ''' <summary>
        ''' Cache of objects keyed by an Integer hash of SQL text plus parameter values. key holds
        ''' the hash from the last setKey or containsKey(sql) call, which keyItem and containsKey()
        ''' then use, so those calls must come first.
        ''' </summary>
        Class storeInfo
            Private store As New Hashtable
            Private key As Integer

            Public Sub setKey(ByVal sql As String, Optional ByVal parameters As Hashtable = Nothing)
                key = getHash(sql, parameters)
            End Sub

            ''' <summary>
            ''' Each entry is treated as a DataTable and disposed together with its DataSet. Entries
            ''' that fail the cast or the dispose are skipped by the empty Catch, and all entries
            ''' are removed at the end.
            ''' </summary>
            Public Sub clear()
                Dim dataKey As Object, tbl As DataTable

                For Each dataKey In store.Keys
                    Try
                        tbl = store(dataKey)
                        If Not IsNothing(tbl.DataSet) Then tbl.DataSet.Dispose()
                        tbl.Dispose()
                    Catch : End Try

                Next

                store.Clear()
            End Sub

            ''' <summary>
            ''' Reads or writes the entry for the key left by the last setKey or containsKey(sql).
            ''' The setter overwrites an existing entry or adds a new one.
            ''' </summary>
            Public Property keyItem() As Object
                Get
                    If store.ContainsKey(key) Then
                        Return store(key)
                    Else
                        Return Nothing
                    End If
                End Get
                Set(ByVal value As Object)
                    If store.ContainsKey(key) Then
                        store(key) = value
                    Else
                        store.Add(key, value)
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Default property that hashes sql and parameters on each access. The getter gives
            ''' Nothing for an unknown hash.
            ''' </summary>
            Default Public Property item(ByVal sql As String, Optional ByVal parameters As Hashtable = Nothing) As Object
                Get
                    Dim hash As Integer

                    hash = getHash(sql, parameters)
                    If store.ContainsKey(hash) Then
                        Return store(hash)
                    Else
                        Return Nothing
                    End If
                End Get
                Set(ByVal value As Object)
                    Dim hash As Integer

                    hash = getHash(sql, parameters)
                    If store.ContainsKey(hash) Then
                        store(hash) = value
                    Else
                        store.Add(hash, value)
                    End If
                End Set
            End Property

            Public Function contains(ByVal sql As String, Optional ByVal parameters As Hashtable = Nothing) As Boolean
                Return store.ContainsKey(getHash(sql, parameters))
            End Function

            Public Function containsKey() As Boolean
                Return store.ContainsKey(key)
            End Function

            ''' <summary>
            ''' Sets key as a side effect, so a keyItem access that follows reads the same entry.
            ''' </summary>
            Public Function containsKey(ByVal sql As String, Optional ByVal parameters As Hashtable = Nothing) As Boolean
                setKey(sql, parameters)
                Return store.ContainsKey(key)
            End Function

            Private Function getHash(ByVal sql As String, Optional ByVal parameters As Hashtable = Nothing) As Integer
                Dim key As String

                sql = Trim(LCase(toStr(sql)))

                If Not IsNothing(parameters) Then
                    For Each key In parameters.Keys
                        sql = Replace(sql, Trim(LCase(toStr(key))), toStr(parameters(key).GetHashCode))
                    Next
                End If

                Return sql.GetHashCode
            End Function

        End Class

        ''' <summary>
        ''' A public cache for each instance, emptied by close.
        ''' </summary>
        Public store As New storeInfo

        ''' <summary>
        ''' Converts the ids to Long() with arrayListToArray and uses the default limit and batch
        ''' size.
        ''' </summary>
        Public Function bulkDelete(ByVal tableName As String, ByVal idColumnName As String, ByVal ids As ArrayList) As String
            Dim idsArray() As Long

            idsArray = arrayListToArray(ids, GetType(Long))

            Return bulkDelete(tableName, idColumnName, idsArray)
        End Function

        ''' <summary>
        ''' Deletes by id in batches of recordsDeleteAtOnce ids OR-ed into one DELETE. It stops
        ''' after deleteLimitRecords ids when that limit is positive and below the count. Errors are
        ''' not thrown: the first failing batch ends the run, and the returned text says why, while
        ''' batches already run stay executed. Nothing means every batch ran and no limit was hit.
        ''' </summary>
        Public Function bulkDelete(ByVal tableName As String, ByVal idColumnName As String, ByVal ids() As Long, Optional ByVal deleteLimitRecords As Integer = 1000 * 1000, Optional ByVal recordsDeleteAtOnce As Integer = 100) As String
            Dim message As String = Nothing, ii As Integer, id As Long, recCounter As Integer, deleteSql As New System.Text.StringBuilder, deleteEndLimit As Integer
            ' Example: 250 ids with a limit of 200 give deleteEndLimit 199, so two batches of 100
            ' run and the limit message is returned.
            If deleteLimitRecords < ids.Length And deleteLimitRecords > 0 Then
                deleteEndLimit = deleteLimitRecords - 1
            Else
                deleteEndLimit = ids.Length - 1
            End If
            Try
                recCounter = 1
                For ii = 0 To deleteEndLimit
                    id = ids(ii)
                    If recCounter = 1 Then
                        deleteSql.Append("delete from " + tableName + " where ")
                    Else
                        deleteSql.Append(" or ")
                    End If
                    deleteSql.Append(idColumnName + "=" + Convert.ToString(id))

                    ' A statement runs when the counter reaches recordsDeleteAtOnce or at the last
                    ' id to delete. For example, 5 ids with the defaults give one "delete ... where
                    ' id=... or ..." statement.
                    If recordsDeleteAtOnce = recCounter Or ii = deleteEndLimit Then
                        executeSQL(deleteSql.ToString)
                        deleteSql = New System.Text.StringBuilder
                        recCounter = 0
                    End If

                    recCounter = recCounter + 1
                Next

                If deleteEndLimit < ids.Length - 1 Then
                    message = message + String.Format("BulkDelete stops at delete record limit: {0}.", deleteLimitRecords) + vbCrLf
                End If
            Catch ex As Exception
                message = message + "BulkDelete error description: " + ex.Message + vbCrLf
            End Try

            Return message
        End Function

#Region "multiple records"
        ''' <summary>
        ''' Repeats the dialect's doubleRecordSqlsTemplate, filled with the table, the temporary
        ''' name tableName + "tmpMp1" and fieldList. Each round drops the temporary table first,
        ''' ignoring errors, and then runs the template's ";"-separated statements one at a time
        ''' with the *AsNewInstance helpers on the client.
        ''' </summary>
        Public Sub multiplyRecords(ByVal recordCount As Integer, ByVal tableName As String, ByVal fieldList As String)
            Dim tableNameTmp As String, sqlStatements As String, sqlsArray() As String, i As Integer, counter As Integer, sqlCount As Integer
            tableNameTmp = tableName + "tmpMp1"
            sqlStatements = String.Format(client.sqlDialect.doubleRecordSqlsTemplate, tableName, tableNameTmp, fieldList)

            counter = 0
            While True
                sqlCount = toInt(executeScalarAsNewInstance("select count(*) from " + tableName, client, Nothing))
                ' The count is read before each round, so the loop ends once the table holds more
                ' than recordCount rows, or after 21 rounds, as counter runs from 0 up to 21.
                If counter > 20 Or recordCount < sqlCount Then Exit While
                counter = counter + 1
                sqlsArray = sqlStatements.Split(";")
                Try
                    executeSQLAsNewInstance("drop table " + tableNameTmp, client, Nothing)
                Catch ex As Exception
                    'possible exceptions:
                    'table tableNameTmp does not exists or
                    'permision problem
                End Try
                For i = 0 To sqlsArray.Length - 1
                    executeSQLAsNewInstance(sqlsArray(i), client, Nothing)
                Next
            End While
        End Sub
#End Region

    End Class

End Namespace
