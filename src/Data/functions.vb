Namespace Data
    Public Module functions

        ''' <summary>
        ''' Shared, writable prefix that getParameterName puts in front of every parameter name it
        ''' builds, so changing it renames all generated parameters at once.
        ''' </summary>
        Public parameterPrefix As String = "@lanranex_sqlp_"

        ''' <summary>
        ''' Coarse category that getBasicType assigns to a column's .NET type; the explicit values
        ''' start at 1, so 0 is not a member.
        ''' </summary>
        Public Enum basicType

            isText = 1
            isNumeric = 2
            isDate = 3
            isBoolean = 4
            isBinary = 5
            isArray = 6

        End Enum

        ''' <summary>
        ''' Classifies a type by its lowercased Type.Name, so System.Int32 is matched as "int32" and
        ''' System.DateTime as "datetime"; a Nullable(Of Integer) has the name "Nullable`1" and so
        ''' falls through to isText.
        ''' </summary>
        Public Function getBasicType(ByVal dbType As Type) As basicType
            Dim typeName As String = dbType.Name.ToLower
            Select Case typeName
                Case "datetime"
                    Return basicType.isDate
                Case "int16", "int32", "int64", "uint16", "uint32", "uint64", "decimal", "double", "single", "long", "short", "integer", "ulong", "ushort", "uinteger", "sbyte", "byte"
                    Return basicType.isNumeric
                Case "boolean", "bit"
                    Return basicType.isBoolean
                ' This case must stay ahead of the EndsWith check, so that Byte() is reported as
                ' isBinary rather than isArray.
                Case "byte[]"
                    Return basicType.isBinary
                Case Else
                    ' Any other array type is reported as isArray, for example String()
                    ' ("string[]"); every remaining type, such as String or Guid, ends as isText.
                    If typeName.EndsWith("[]") Then
                        Return basicType.isArray
                    End If
                    Return basicType.isText
            End Select

        End Function
#Region " Utility custom functions "
        ''' <summary>
        ''' Looks up rows through the table's DefaultView, so the keys are matched against that
        ''' view's Sort columns, one value per sort column, in order.
        ''' </summary>
        Public Function findDVRows(ByVal dataTable As DataTable, ByVal keys As ArrayList) As DataRowView()

            ' convert the keys into an array of objects for the Find method

            Dim thisKey(keys.Count - 1) As Object
            ' CopyTo keeps the list order, so the ArrayList must hold the key values in the same
            ' order as the sort columns.
            keys.CopyTo(thisKey)

            Dim dv As DataView = dataTable.DefaultView
            Return dv.FindRows(thisKey)

        End Function
        ''' <summary>
        ''' Tables(tableName) gives Nothing for an unknown name, which then fails inside the
        ''' DataTable overload.
        ''' </summary>
        Public Function findDVRows(ByVal dataset As DataSet, ByVal tableName As String, ByVal keys As ArrayList) As DataRowView()
            Return findDVRows(dataset.Tables(tableName), keys)
        End Function
        ''' <summary>
        ''' Returns the underlying DataRow of the first view match, not the DataRowView, or Nothing
        ''' when there is no match.
        ''' </summary>
        Public Function findDVRow(ByVal dataTable As DataTable, ByVal keys As ArrayList) As DataRow

            ' convert the keys into an array of objects for the Find method

            Dim thisKey(keys.Count - 1) As Object

            keys.CopyTo(thisKey)

            Dim dv As DataView = dataTable.DefaultView

            Dim itemIndex As Integer = dv.Find(thisKey)

            ' DataView.Find gives -1 when no row matches the key.
            If itemIndex >= 0 Then

                Return dv(itemIndex).Row

            End If
            Return Nothing
        End Function
        Public Function findDVRow(ByVal dataset As DataSet, ByVal tableName As String, ByVal keys As ArrayList) As DataRow
            Return findDVRow(dataset.Tables(tableName), keys)
        End Function
        ''' <summary>
        ''' Returns Nothing both when no row matches and when the column holds DBNull, so callers
        ''' cannot tell the two cases apart.
        ''' </summary>
        Public Function findDVfield(ByVal dataTable As DataTable, ByVal columnName As String, ByVal keys As ArrayList) As Object
            ' convert the keys into an array of objects for the Find method
            Dim thisKey(keys.Count - 1) As Object
            keys.CopyTo(thisKey)

            Dim dv As DataView = dataTable.DefaultView
            Dim itemIndex As Integer = dv.Find(thisKey)
            Dim riga As DataRow
            If itemIndex >= 0 Then
                riga = dv(itemIndex).Row
                If Not IsDBNull(riga(columnName)) Then
                    Return riga(columnName)
                End If
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Same lookup as the ArrayList overload, but the key array is passed to Find without
        ''' copying.
        ''' </summary>
        Public Function findDVfield(ByVal dataTable As DataTable, ByVal columnName As String, ByVal keys() As Object) As Object

            Dim dv As DataView = dataTable.DefaultView
            Dim itemIndex As Integer = dv.Find(keys)
            Dim riga As DataRow
            If itemIndex >= 0 Then
                riga = dv(itemIndex).Row
                If Not IsDBNull(riga(columnName)) Then
                    Return riga(columnName)
                End If
            End If
            Return Nothing
        End Function
        ''' <summary>
        ''' Single-value key, meant for a view sorted on one column.
        ''' </summary>
        Public Function findDVfield(ByVal dataTable As DataTable, ByVal columnName As String, ByVal key As Object) As Object

            Dim dv As DataView = dataTable.DefaultView
            Dim itemIndex As Integer = dv.Find(key)
            Dim riga As DataRow
            If itemIndex >= 0 Then
                riga = dv(itemIndex).Row
                If Not IsDBNull(riga(columnName)) Then
                    Return riga(columnName)
                End If
            End If
            Return Nothing
        End Function
        Public Function findDVfield(ByVal dataSet As DataSet, ByVal tableName As String, ByVal columnName As String, ByVal keys As ArrayList) As Object
            Return findDVfield(dataSet.Tables(tableName), columnName, keys)
        End Function
        ''' <summary>
        ''' Builds a repeated equality clause; for example, with fieldName "name" and the list {"a",
        ''' "O'b"}, it gives name ='a' OR name ='O''b'. An empty list gives "", and a non-list
        ''' value, including a single String, gives Nothing.
        ''' </summary>
        Public Function sqlRepeatOperatorClause(ByVal fieldValues As Object, ByVal fieldName As String, Optional ByVal operatorName As String = "OR", Optional ByVal quotationMark As String = "'") As String
            If TypeOf fieldValues Is IList Then
                Dim nomi As IList = fieldValues
                Dim counter As Integer
                Dim sqlText As New Text.StringBuilder
                For counter = 0 To nomi.Count - 1

                    If counter > 0 Then
                        sqlText.Append(" ")
                        sqlText.Append(operatorName)
                        sqlText.Append(" ")
                    End If
                    sqlText.Append(fieldName)
                    sqlText.Append(" =")
                    sqlText.Append(quotationMark)
                    Dim valueText As String = SKYPECHATREMOVE.functions.toStr(nomi(counter), False)
                    ' Each quote mark inside the value is doubled so that it cannot close the
                    ' literal early; with an empty quotationMark the value is appended as is.
                    If Not String.IsNullOrEmpty(quotationMark) AndAlso Not IsNothing(valueText) Then
                        valueText = valueText.Replace(quotationMark, quotationMark & quotationMark)
                    End If
                    sqlText.Append(valueText)
                    sqlText.Append(quotationMark)
                Next
                Return sqlText.ToString()
            Else
                Return Nothing
            End If

        End Function
        ''' <summary>
        ''' Opens a dataAccess just for this call and closes it in Finally, even when the query
        ''' throws. Copy returns a table that belongs to no DataSet, which is what lets
        ''' addTableToDataSetAsNewInstance add it to another one.
        ''' </summary>
        Public Function getDataTableAsNewInstance(ByVal sql As String, ByVal client As client, Optional ByVal tableName As String = "", Optional ByVal parameters As Hashtable = Nothing) As DataTable
            Dim da As New dataAccess(client), data As DataTable
            Try
                data = da.getDataTable(sql, tableName, parameters).Copy
            Finally
                da.close()
            End Try
            Return data
        End Function

        ''' <summary>
        ''' Same open, run, always-close pattern as getDataTableAsNewInstance, returning the scalar
        ''' read before the close.
        ''' </summary>
        Public Function executeScalarAsNewInstance(ByVal sqlStatement As String, ByVal client As client, Optional ByVal parameters As Hashtable = Nothing) As Object
            Dim da As New dataAccess(client), value As Object
            Try
                value = da.executeScalar(sqlStatement, parameters)
            Finally
                da.close()
            End Try
            Return value
        End Function
        ''' <summary>
        ''' Runs a statement with no result, and the connection is closed whether or not it fails.
        ''' </summary>
        Public Sub executeSQLAsNewInstance(ByVal sqlStatement As String, ByVal client As client, Optional ByVal parameters As Hashtable = Nothing)
            Dim da As New dataAccess(client)
            Try
                da.executeSQL(sqlStatement, parameters)
            Finally
                da.close()
            End Try
        End Sub
        ''' <summary>
        ''' Sets every column except the first (index 0) to DBNull. Each assignment has its own Try,
        ''' so a column that refuses DBNull, such as a read-only column, is skipped and the rest are
        ''' still cleared.
        ''' </summary>
        Public Sub clearRowValues(ByVal dRow As DataRow)
            Dim intR As Integer
            For intR = 1 To dRow.ItemArray.Length - 1
                Try
                    dRow(intR) = System.DBNull.Value
                Catch
                End Try
            Next
        End Sub

        Public Sub addTableToDataSetAsNewInstance(ByRef dataSet As DataSet, ByRef sqlStatement As String, ByVal tableName As String, ByVal client As client, Optional ByVal defaultDataViewSort As String = Nothing, Optional ByVal parameters As Hashtable = Nothing)
            ' An existing table with the same name is removed first, because the DataSet rejects a
            ' second table with the same name.
            If dataSet.Tables.Contains(tableName) Then
                dataSet.Tables.Remove(tableName)
            End If
            Dim table As DataTable = getDataTableAsNewInstance(sqlStatement, client, tableName, parameters)

            dataSet.Tables.Add(table)

            ' The sort is stored in the DataSet's DefaultViewManager settings for this table name,
            ' and it is applied only when a value is passed.
            If Not IsNothing(defaultDataViewSort) Then
                dataSet.DefaultViewManager.DataViewSettings(tableName).Sort = defaultDataViewSort
            End If
        End Sub
        ''' <summary>
        ''' The result always starts with parameterPrefix, followed by the text of parameterName as
        ''' given by toStr.
        ''' </summary>
        Public Function getParameterName(ByVal parameterName As String) As String
            Return parameterPrefix & SKYPECHATREMOVE.functions.toStr(parameterName, False)
        End Function
#End Region
    End Module
End Namespace
