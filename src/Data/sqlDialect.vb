' Keeps one database engine's SQL conventions in public fields: parameter marker format, row-limit
' style, the LIKE concatenation template, identity and database-name queries, a row-copy template
' and a culture with its LCID. Assigning type is the hub, because its setter fills those fields
' for one engine and calls the concatenation setter, which in turn derives templateConcatLIKE.
' setTypeByConnection picks the engine from a live connection, but only when no type has been
' chosen explicitly. It does this by assigning each type in turn and matching that type's hint
' lists against the ODBC connection string or the native connection's type name.
' prepareSqlStatement lets subscribers rewrite statement text in place.
Namespace Data
    Public Class sqlDialect

#Region "properties"
        Public parameterQueryFormat As String
        Public parameterCollectionFormat As String
        Public Enum sqlQueryValue
            asParameter
            asString
        End Enum
        ''' <summary>
        ''' Only the msAccess case of the type setter changes this to asString. setTypeByConnection
        ''' switches both this and datetimeQueryValue to asString when no parameter format is left.
        ''' </summary>
        Public numericQueryValue As data.sqlDialect.sqlQueryValue = data.sqlDialect.sqlQueryValue.asParameter
        Public datetimeQueryValue As data.sqlDialect.sqlQueryValue = data.sqlDialect.sqlQueryValue.asParameter
        Public Enum emptyStrings
            isNotNull
            isNull
        End Enum
        ''' <summary>
        ''' Only the oracle case switches this to isNull. No other assignment sets it back.
        ''' </summary>
        Public emptyString As emptyStrings = emptyStrings.isNotNull
        Public getIdentitySelectSQL As String = ""
        Public getDbNameSelectSQL As String = ""


        ''' <summary>
        ''' Any assignment to type sets this to True, and setTypeByConnection returns at once while
        ''' it is True. The parameterless constructor clears it, so detection can run; the
        ''' constructor that takes a dialect leaves it set.
        ''' </summary>
        Friend isSyntaxSet As Boolean = False
        Public Enum versionMsSql
            pre2005 = 1
            is2005 = 2
        End Enum
        ''' <summary>
        ''' Only limitMode changes here. The type setter assigns limitMode for msSQL, so call this
        ''' after setting type, or the setter puts top back.
        ''' </summary>
        Public Sub setVersionMsSQL(ByVal version As versionMsSql)
            Select Case version
                Case Data.sqlDialect.versionMsSql.is2005
                    limitMode = data.sqlDialect.limitModes.row_number
                Case Data.sqlDialect.versionMsSql.pre2005
                    limitMode = data.sqlDialect.limitModes.top
            End Select
        End Sub
        Public Enum types
            standard2003
            msSQL
            mySql
            msAccess
            oracle
            db2
            undefined
        End Enum
        Public Enum limitModes
            top
            limit
            row_number
            rownum
            fetchFirstRowsOnly
            fastSqlStandard2003
            none
        End Enum
        ''' <summary>
        ''' Assigned by every case of the type setter and again by setVersionMsSQL, so the last of
        ''' these calls wins.
        ''' </summary>
        Public limitMode As data.sqlDialect.limitModes

        Public Enum concatenations
            concatFunction
            plusOperator
            doubleVerticalLine
            undefined
        End Enum

        Private _concatenation As data.sqlDialect.concatenations
        ''' <summary>
        ''' The setter stores the value and rebuilds templateConcatLIKE for it, so the template
        ''' always matches the last concatenation assigned.
        ''' </summary>
        Public Property concatenation() As data.sqlDialect.concatenations
            Get
                Return _concatenation
            End Get
            Set(ByVal value As data.sqlDialect.concatenations)
                _concatenation = value
                Select Case value
                    Case Data.sqlDialect.concatenations.plusOperator
                        ' With format arguments ("a=1", "name", "@p") this gives "(a=1) name LIKE
                        ' '%'+@p+'%'".
                        templateConcatLIKE = "({0}) {1} LIKE '%'+{2}+'%'"
                    Case Data.sqlDialect.concatenations.doubleVerticalLine
                        templateConcatLIKE = "({0}) {1} LIKE '%'||{2}||'%'"
                    Case Data.sqlDialect.concatenations.concatFunction
                        templateConcatLIKE = "({0}) {1} LIKE CONCAT('%',{2},'%')"
                    Case Else
                        ' The undefined case places {2} inside the quoted pattern, so the value is
                        ' inlined as literal text rather than concatenated.
                        templateConcatLIKE = "({0}) {1} LIKE '%{2}%'"
                End Select
            End Set
        End Property
        Public templateConcatLIKE As String
        ''' <summary>
        ''' Per the trailing note, {0} is the source table, {1} the target and {2} the field list.
        ''' For msSQL the template copies the rows into {1} and then inserts them back into {0}.
        ''' </summary>
        Public doubleRecordSqlsTemplate As String '{FROM},{TO},{FIELDS}

        Private _dbSyntax As data.sqlDialect.types
        ''' <summary>
        ''' Each case assigns only some fields, and anything a case leaves out keeps the value from
        ''' earlier assignments. Setting msAccess after msSQL, for example, leaves
        ''' parameterQueryFormat at "@{0}".
        ''' </summary>
        Public Property type() As data.sqlDialect.types
            Get
                Return _dbSyntax
            End Get
            Set(ByVal value As data.sqlDialect.types)
                isSyntaxSet = True
                Select Case value
                    Case data.sqlDialect.types.standard2003
                        ' In the max query, {0} sits after FROM and {1} inside MAX, so the
                        ' arguments are the table and then the column.
                        limitMode = data.sqlDialect.limitModes.fastSqlStandard2003
                        concatenation = data.sqlDialect.concatenations.doubleVerticalLine
                        getIdentitySelectSQL = " select max({1}) from {0}"
                    Case data.sqlDialect.types.msSQL
                        limitMode = data.sqlDialect.limitModes.top
                        concatenation = data.sqlDialect.concatenations.plusOperator
                        getIdentitySelectSQL = "select @@IDENTITY"
                        ' Hint lists are semicolon-separated substrings that setTypeByConnection
                        ' compares case-insensitively. This list is matched against ODBC
                        ' connection strings, nativeConnectionHintList against the connection's
                        ' type name.
                        odbcConnectionStringHintList = "{SQL Server};{SQL Native Client};{SQL Server"
                        nativeConnectionHintList = "system.Data.SqlClient"
                        parameterQueryFormat = "@{0}"
                        doubleRecordSqlsTemplate = "SELECT {2} INTO {1} FROM {0};INSERT INTO {0}({2}) SELECT {2} FROM {1}"
                        getDbNameSelectSQL = "SELECT db_name()"
                    Case data.sqlDialect.types.msAccess
                        limitMode = data.sqlDialect.limitModes.top
                        getIdentitySelectSQL = " select max({1}) from {0}"
                        concatenation = data.sqlDialect.concatenations.plusOperator
                        numericQueryValue = data.sqlDialect.sqlQueryValue.asString
                        odbcConnectionStringHintList = "{Microsoft Access Driver (*.mdb)};{Microsoft Access"
                        doubleRecordSqlsTemplate = "SELECT {2} INTO {1} FROM {0};INSERT INTO {0}({2}) SELECT {2} FROM {1}"
                    Case data.sqlDialect.types.oracle
                        limitMode = data.sqlDialect.limitModes.rownum
                        concatenation = data.sqlDialect.concatenations.doubleVerticalLine
                        odbcConnectionStringHintList = "{Microsoft ODBC for Oracle};{Oracle;{Microsoft ODBC for Oracle"
                        emptyString = Data.sqlDialect.emptyStrings.isNull
                        nativeConnectionHintList = "oracle"
                        getIdentitySelectSQL = " select max({1}) from {0}"
                        parameterQueryFormat = ":{0}"
                        doubleRecordSqlsTemplate = "CREATE TABLE {1} AS (SELECT * FROM {0});INSERT INTO {0}({2}) SELECT {2} FROM {1}"
                        getDbNameSelectSQL = "select ora_database_name from dual;"
                    Case data.sqlDialect.types.db2
                        limitMode = data.sqlDialect.limitModes.fetchFirstRowsOnly
                        concatenation = data.sqlDialect.concatenations.doubleVerticalLine
                        odbcConnectionStringHintList = "{IBM DB2 ODBC;{IBM DB2"
                        nativeConnectionHintList = "db2"
                        getIdentitySelectSQL = " select max({1}) from {0}"
                        getDbNameSelectSQL = "select db_name"
                    Case data.sqlDialect.types.mySql
                        limitMode = data.sqlDialect.limitModes.limit
                        concatenation = data.sqlDialect.concatenations.concatFunction
                        odbcConnectionStringHintList = "{mySQL"
                        getIdentitySelectSQL = "SELECT LAST_INSERT_ID()"
                        nativeConnectionHintList = "mySql"
                        ' The "?" prefix keeps named parameters distinct in MySQL.
                        parameterQueryFormat = "?{0}" 'mySql must differentiate its parameters 
                        doubleRecordSqlsTemplate = "CREATE TABLE {1} (SELECT * FROM {0});INSERT INTO {0}({2}) SELECT {2} FROM {1}"
                        getDbNameSelectSQL = "select DATABASE();"
                    Case data.sqlDialect.types.undefined
                        limitMode = data.sqlDialect.limitModes.none
                        concatenation = Data.sqlDialect.concatenations.undefined
                        getIdentitySelectSQL = " select max({1}) from {0}"
                End Select
                _dbSyntax = value
            End Set
        End Property
        Public Sub New()
            ' The type setter assigns concatenation again for undefined, so this line only gives
            ' templateConcatLIKE its first value.
            concatenation = Data.sqlDialect.concatenations.undefined
            type = Data.sqlDialect.types.undefined
            ' This clears the flag that the type assignment just set, so setTypeByConnection can
            ' still detect the engine.
            isSyntaxSet = False
            ' Going through the property also computes databaseLanguageLCID.
            dbEngineTwoLetterISOCultureName = "en-US"
        End Sub
        Public Sub New(ByVal dialect As data.sqlDialect.types)
            concatenation = Data.sqlDialect.concatenations.undefined
            ' isSyntaxSet stays True, so setTypeByConnection will not override the chosen dialect.
            type = dialect
            dbEngineTwoLetterISOCultureName = "en-US"
        End Sub

        Private _dbEngineTwoLetterISOCultureName As String
        Public Property dbEngineTwoLetterISOCultureName As String
            Get
                Return _dbEngineTwoLetterISOCultureName
            End Get
            Set(ByVal value As String)
                _dbEngineTwoLetterISOCultureName = value
                setDbCulture()
            End Set
        End Property
        Public ReadOnly Property databaseLanguageLCID As Int32
            Get
                Return _databaseLanguageLCID
            End Get
        End Property
        Private _databaseLanguageLCID As Int32
       
        ''' <summary>
        ''' Passes the culture name to SKYPECHATREMOVE.functions.getCultureID and caches the result
        ''' for databaseLanguageLCID.
        ''' </summary>
        Private Sub setDbCulture()
            ' The LCID follows every culture assigned.
            _databaseLanguageLCID = SKYPECHATREMOVE.functions.getCultureID(dbEngineTwoLetterISOCultureName)
        End Sub

        Private Function isOdbc(ByVal connection As Object) As Boolean
            ' This is a case-insensitive match on the runtime type's full name. For example,
            ' "System.Data.Odbc.OdbcConnection" lowercases to a string containing ".odbc".
            If InStr(LCase(connection.GetType.ToString), ".odbc") > 0 Then
                Return True
            Else
                Return False
            End If
        End Function
        Public Sub setTypeByConnection(ByRef client As client, ByVal connectionString As String)
            If isSyntaxSet Then Exit Sub
            ' Starts at undefined (value 6). Any other value means a hint matched.
            Dim dbTypeForThisConnection As Integer = Data.sqlDialect.types.undefined
            If isOdbc(client.genericConnection) Then
                With client
                    ' Enum.GetValues returns types in value order, from standard2003 through
                    ' undefined. The first type whose hint matches wins, so a string containing
                    ' "{SQL Server}" stops the loop at msSQL.
                    For Each possibleType As Integer In [Enum].GetValues(Data.sqlDialect.types.msSQL.GetType)
                        With Me
                            ' The list is cleared before each assignment because types without
                            ' ODBC hints do not set it. Without the clear, the previous type's
                            ' hints would be tested again under this type.
                            .odbcConnectionStringHintList = ""
                            .type = possibleType
                        End With
                        Dim connectionStringArray As String() = Split(Me.odbcConnectionStringHintList, ";")
                        Dim iHint As Integer
                        For iHint = 0 To connectionStringArray.Length - 1
                            ' Splitting an empty list gives one empty element, and the length
                            ' check skips it rather than letting an empty hint match every string.
                            If Len(connectionStringArray(iHint)) > 0 AndAlso _
                            InStr(LCase(connectionString), LCase(connectionStringArray(iHint)), CompareMethod.Text) > 0 Then
                                dbTypeForThisConnection = possibleType
                                Exit For
                            End If
                        Next
                        If dbTypeForThisConnection <> Data.sqlDialect.types.undefined Then
                            ' ODBC uses positional "?" markers instead of named ones.
                            parameterQueryFormat = "?"
                            Exit For
                        End If
                    Next
                End With
            Else
                For Each possibleType As Integer In [Enum].GetValues(Data.sqlDialect.types.msSQL.GetType)
                    With Me
                        .nativeConnectionHintList = ""
                        .type = possibleType
                    End With
                    Dim nativeConnectionHintArray As String() = Split(Me.nativeConnectionHintList, ";")
                    Dim iHint As Integer
                    For iHint = 0 To nativeConnectionHintArray.Length - 1
                        ' For example, "System.Data.SqlClient.SqlConnection" contains
                        ' "system.data.sqlclient", so it matches msSQL.
                        If Len(nativeConnectionHintArray(iHint)) > 0 AndAlso _
                        InStr(LCase(client.genericConnection.GetType.ToString), LCase(nativeConnectionHintArray(iHint)), CompareMethod.Text) > 0 Then
                            dbTypeForThisConnection = possibleType
                            Exit For
                        End If
                    Next
                    If dbTypeForThisConnection <> Data.sqlDialect.types.undefined Then Exit For
                Next
            End If
            ' The loops left the last type tried in effect. If nothing matched, that is
            ' undefined's settings. On a match, assigning type again reapplies the matched
            ' engine's settings.
            If dbTypeForThisConnection <> Data.sqlDialect.types.undefined Then
                Me.type = dbTypeForThisConnection
            End If

            ' Clears the flag that the type assignments set, so a later call detects again unless
            ' type is assigned explicitly in between.
            isSyntaxSet = False
            ' With no parameter format, numeric and date values are sent as text in the statement.
            If SKYPECHATREMOVE.functions.toStr(parameterQueryFormat, False) = "" Then
                numericQueryValue = Data.sqlDialect.sqlQueryValue.asString
                datetimeQueryValue = Data.sqlDialect.sqlQueryValue.asString
            End If

        End Sub
        Private nativeConnectionHintList As String
        Private odbcConnectionStringHintList As String

        Public Event prepareSqlStatementEvent(ByRef sqlStatement As String)
        ''' <summary>
        ''' The event argument is ByRef, so any handler can replace sqlStatement and the caller sees
        ''' the changed text. With no subscribers, the text is unchanged.
        ''' </summary>
        Friend Sub prepareSqlStatement(ByRef sqlStatement As String)
            RaiseEvent prepareSqlStatementEvent(sqlStatement)
        End Sub
#End Region
    End Class

End Namespace
