' Gathers general-purpose helpers: XML round-tripping for DataSet and DataTable, gzip and deflate
' byte compression, bit flags, loose type conversion, text cleanup, reflection-based member
' copying, culture-aware number and date formatting, and reading web request values. Most helpers
' route input through toStr, isEmpty and toType. As a result, Nothing, DBNull and empty strings
' are treated alike, and a failed conversion usually falls back to a default instead of throwing.
' The convert helpers temporarily replace the current thread's culture and restore the entry
' culture before returning. State lives in module-level fields: a culture-name cache shared by
' getCultureID and getCulture, the resource directory name, and a table that customLocalizeSet
' fills and customLocalizeGet reads, keyed by the thread culture at call time. Because a Module's
' fields are shared, every caller in the process sees the same state.
Imports System.Text
Imports Microsoft.Win32
Imports System.IO
Imports System.Reflection
Imports System.Text.RegularExpressions

Public Module functions
    ''' <summary>
    ''' Serializes the DataSet with its inline schema into a MemoryStream, decodes those bytes as
    ''' UTF-8 text and puts an XML declaration line in front; the String overload of
    ''' getDatasetString reads such text back.
    ''' </summary>
    Public Function getDatasetString(ByVal dataSet As System.Data.DataSet) As String
        Dim ms As New System.IO.MemoryStream

        ' WriteSchema embeds the column definitions, so ReadXml on the other side restores column
        ' types rather than inferring every column as text.
        dataSet.WriteXml(ms, System.Data.XmlWriteMode.WriteSchema)
        ms.Flush()

        Dim xmlHeader As String = "<?xml version=""1.0"" encoding=""UTF-8""?>"
        ' toStr with True hands back a separate string instance; the declaration and a CRLF
        ' precede the decoded XML.
        Dim ret As String = xmlHeader + vbCrLf + toStr(System.Text.Encoding.GetEncoding("utf-8").GetString(ms.ToArray()), True)

        ms.Close()
        ms.Dispose()

        Return ret
    End Function

    ''' <summary>
    ''' Rebuilds a DataSet from XML text such as getDatasetString produces: the string is encoded to
    ''' UTF-8 bytes, written to a MemoryStream and read with ReadXml, which takes the schema from
    ''' the text when one is embedded.
    ''' </summary>
    Public Function getDatasetString(ByVal datasetString As String) As System.Data.DataSet
        Dim retDataset As New DataSet
        Dim ms As New System.IO.MemoryStream
        Dim bytes() As Byte = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(datasetString)

        ms.Write(bytes, 0, bytes.Length)
        ms.Flush()
        ' Write leaves the stream at its end; without rewinding to 0, ReadXml would find no data
        ' to read.
        ms.Position = 0

        retDataset.ReadXml(ms)

        ms.Close()
        ms.Dispose()

        Return retDataset
    End Function

    ''' <summary>
    ''' Same as the DataSet overload but for a single DataTable: schema plus data as UTF-8 XML text
    ''' with a declaration line in front.
    ''' </summary>
    Public Function getDatatableString(ByVal dataTable As System.Data.DataTable) As String
        Dim ms As New System.IO.MemoryStream

        dataTable.WriteXml(ms, System.Data.XmlWriteMode.WriteSchema)
        ms.Flush()

        Dim xmlHeader As String = "<?xml version=""1.0"" encoding=""UTF-8""?>"
        Dim ret As String = xmlHeader + vbCrLf + toStr(System.Text.Encoding.GetEncoding("utf-8").GetString(ms.ToArray()), True)

        ms.Close()
        ms.Dispose()

        Return ret
    End Function

    ''' <summary>
    ''' Counterpart of the DataTable serializer: the text goes through a rewound MemoryStream into
    ''' ReadXml on a new DataTable, which relies on the embedded schema to define its columns.
    ''' </summary>
    Public Function getDatatableString(ByVal datatableString As String) As DataTable
        Dim retDatatable As New DataTable
        Dim ms As New System.IO.MemoryStream
        Dim bytes() As Byte = System.Text.Encoding.GetEncoding("UTF-8").GetBytes(datatableString)

        ms.Write(bytes, 0, bytes.Length)
        ms.Flush()
        ms.Position = 0

        retDatatable.ReadXml(ms)

        ms.Close()
        ms.Dispose()

        Return retDatatable
    End Function

    ''' <summary>
    ''' Picks the stream class in compress and decompress; gzip selects GZipStream and every other
    ''' value, deflate included, goes to the DeflateStream branch.
    ''' </summary>
    Public Enum compressionType
        gzip = 1
        deflate = 2
    End Enum

    Public Enum boolFormat
        None = 0
        YesNo = 1
        OnOff = 2
    End Enum

    ''' <summary>
    ''' Selects where req(source, key) looks; all hands the key to the request's combined lookup
    ''' instead of one collection.
    ''' </summary>
    Public Enum requestType
        queryString = 0
        cookie = 1
        form = 2
        all = 3
    End Enum

    ''' <summary>
    ''' Compresses byteIn into a new array, with gzip framing by default or raw deflate otherwise;
    ''' decompress must be called with the same compressionType to get the input back.
    ''' </summary>
    Public Function compress(ByVal byteIn() As Byte, Optional ByVal compressionType As compressionType = compressionType.gzip) As Byte()
        Dim msByte As New MemoryStream
        Dim gzByte As Compression.GZipStream
        Dim defByte As Compression.DeflateStream

        Select Case compressionType
            Case compressionType.gzip
                ' leaveOpen True keeps msByte usable after the compressor is closed, and that
                ' Close is what flushes the last compressed block, so ToArray has to come after
                ' it.
                gzByte = New Compression.GZipStream(msByte, Compression.CompressionMode.Compress, True)
                gzByte.Write(byteIn, 0, byteIn.Length)
                gzByte.Close()
            Case Else
                defByte = New Compression.DeflateStream(msByte, Compression.CompressionMode.Compress, True)
                defByte.Write(byteIn, 0, byteIn.Length)
                defByte.Close()
        End Select

        Return msByte.ToArray()
    End Function

    ''' <summary>
    ''' Inflates byteIn by copying it into a rewound MemoryStream and pulling decompressed bytes
    ''' through the matching stream class, chunk by chunk, into msOut; data compressed with the
    ''' other compressionType will not decode.
    ''' </summary>
    Public Function decompress(ByVal byteIn() As Byte, Optional ByVal compressionType As compressionType = compressionType.gzip) As Byte()
        Dim msByte As New MemoryStream
        msByte.Write(byteIn, 0, byteIn.Length)
        ' The decompressor reads from the current position, so the stream is rewound after being
        ' filled.
        msByte.Position = 0

        Dim msOut As New MemoryStream
        Dim b(64) As Byte
        Dim count As Integer = -1
        Dim gzByte As Compression.GZipStream
        Dim defByte As Compression.DeflateStream

        Select Case compressionType
            Case compressionType.gzip
                gzByte = New Compression.GZipStream(msByte, Compression.CompressionMode.Decompress, True)

                ' Read returns 0 only at the end of the compressed data, so the loop keeps copying
                ' partial chunks until then; a chunk may be shorter than the buffer.
                Do
                    count = gzByte.Read(b, 0, b.Length)
                    If count > 0 Then
                        msOut.Write(b, 0, count)
                    End If
                Loop While count > 0

                gzByte.Close()
            Case Else
                defByte = New Compression.DeflateStream(msByte, Compression.CompressionMode.Decompress, True)

                Do
                    count = defByte.Read(b, 0, b.Length)
                    If count > 0 Then
                        msOut.Write(b, 0, count)
                    End If
                Loop While count > 0

                defByte.Close()
        End Select

        Return msOut.ToArray()
    End Function

    ''' <summary>
    ''' Sets or clears bit numberOfRight in the rights mask and returns the new mask. Example:
    ''' rights 5 (binary 101), numberOfRight 1 and Value True test mask 2, which is clear, so 5 Or 2
    ''' = 7; rights 7 with Value False gives 7 Xor 2 = 5.
    ''' </summary>
    Public Function setRight(ByVal rights As Integer, ByVal numberOfRight As Integer, ByVal Value As Boolean) As Integer
        numberOfRight = 2 ^ numberOfRight
        Dim curValue As Boolean = (numberOfRight And rights)

        If numberOfRight > rights Then curValue = False

        ' Xor toggles, so it runs only when the bit is known to be set; a bit that already has the
        ' wanted state leaves rights unchanged.
        If (Not curValue And Value) Then
            rights = rights Or numberOfRight
        ElseIf (Not Value And curValue) Then
            rights = rights Xor numberOfRight
        End If
        Return rights
    End Function

    ''' <summary>
    ''' Splits text into runs of letters: each run of non-letters becomes one space, then the string
    ''' is split. Example: "Hi, there!" builds "Hi there " and yields {"Hi", "there", ""}.
    ''' </summary>
    Public Function getWords(ByVal text As String) As String()
        Dim wordsLine As New System.Text.StringBuilder
        Dim lastIsLetter As Boolean

        For n As Integer = 1 To text.Length
            ' Mid is 1-based, which is why n runs from 1 to Length.
            Dim c As Char = Mid(text, n, 1)
            If (Char.IsLetter(c)) Then
                wordsLine.Append(c)
                lastIsLetter = True
            Else
                If lastIsLetter Then
                    wordsLine.Append(" ")
                    lastIsLetter = False
                End If
            End If
        Next

        ' Split with no arguments breaks on whitespace, so text ending in a non-letter leaves an
        ' empty last element, and empty text gives a single empty element.
        Return wordsLine.ToString.Split()
    End Function

    ''' <summary>
    ''' Tests mainObject against compareObject, which may be a plain value or a string starting with
    ''' an operator. The checks run in order and the first that decides returns: a bare "!=" or
    ''' "&lt;&gt;" means non-empty, a bare "=" means empty, a Nothing or DBNull mainObject matches
    ''' only an empty compareObject, then operator prefixes, then substring and equality fallbacks.
    ''' Conversion errors are swallowed so the next check still runs.
    ''' </summary>
    Public Function compareObjectMatch(ByVal mainObject As Object, ByVal compareObject As Object) As Boolean
        Dim convertedCompareObject As Object = Nothing
        Dim convertedMainObject As Object = Nothing

        Try
            ' A bare "!=" or "<>" with nothing after it asks whether mainObject has any value;
            ' isEmpty treats Nothing, DBNull and "" as empty.
            If toStr(compareObject, False) = "!=" Or toStr(compareObject, False) = "<>" Then
                'not equals
                If Not isEmpty(mainObject) Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
        End Try

        Try
            ' A bare "=" is the reverse test: it matches only an empty mainObject.
            If toStr(compareObject, False) = "=" Then
                If isEmpty(mainObject) Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
        End Try


        ' Past this point mainObject is neither Nothing nor DBNull, which the GetType calls below
        ' depend on.
        If IsNothing(mainObject) Or IsDBNull(mainObject) Then
            If isEmpty(compareObject) Then
                Return True
            Else
                Return False
            End If
        End If

        Dim compareValue As Integer = 0

        If Not IsNothing(compareObject) Then
            ' Operator prefixes are parsed only when mainObject is a string, date or numeric value
            ' and compareObject is a string.
            If (mainObject.GetType Is GetType(String) Or _
                mainObject.GetType Is GetType(Date) Or _
                mainObject.GetType Is GetType(DateTime) Or _
                isNumberType(mainObject)) And compareObject.GetType Is GetType(String) Then

                If Len(toStr(compareObject, False)) > 0 Then
                    Try
                        Try
                            Dim comp As New Collections.Comparer(Threading.Thread.CurrentThread.CurrentCulture)
                            ' First pass: the first character is a one-character operator and the
                            ' rest is converted to mainObject's type. Example: mainObject 10 and
                            ' ">5" convert "5" to 5, and Compare(10, 5) > 0 gives True. For ">=5"
                            ' the remainder "=5" fails to convert, the exception is caught and the
                            ' two-character pass runs.
                            convertedMainObject = toType(Mid(toStr(compareObject, False), 2), mainObject.GetType)
                            Dim firstChar As String = Left(toStr(compareObject, False), 1)
                            If (firstChar = "=" And Object.Equals(mainObject, convertedMainObject)) Then
                                compareValue = 1
                                Return True
                            ElseIf firstChar = ">" And (comp.Compare(mainObject, convertedMainObject) > 0) Or firstChar = "<" And (comp.Compare(mainObject, convertedMainObject) < 0) Then
                                Return True
                            End If
                        Catch ex As Exception

                        End Try

                        ' Second pass strips two characters. Example: mainObject 3 and "<=5"
                        ' arrive here after "=5" failed to convert; "5" becomes 5 and Compare(3,
                        ' 5) <= 0 returns True.
                        If Len(toStr(compareObject, False)) > 1 Then
                            Dim firstTwoChars As String = Left(toStr(compareObject, False), 2)
                            convertedMainObject = toType(Mid(toStr(compareObject, False), 3), mainObject.GetType)

                            If mainObject.GetType Is GetType(String) Then
                                'test for String values
                                'like test
                                If firstTwoChars = "!=" And InStr(LCase(toStr(mainObject, False)), LCase(toStr(convertedMainObject, False))) = 0 Then
                                    Return True
                                ElseIf firstTwoChars = "<>" And toStr(mainObject, False) <> toStr(convertedMainObject, False) Then
                                    compareValue = 3
                                    Return True
                                End If
                            Else
                                'test for numeric and date
                                Dim comp As New Collections.Comparer(Threading.Thread.CurrentThread.CurrentCulture)
                                ' Numbers and dates accept "<>" and "!=" as not-equal, and either
                                ' order of ">=" or "=>" and "<=" or "=<"; the Comparer uses the
                                ' current thread culture.
                                If (firstTwoChars = "<>" Or firstTwoChars = "!=") And Not Object.Equals(mainObject, convertedMainObject) Then
                                    Return True
                                ElseIf ((firstTwoChars = ">=" Or firstTwoChars = "=>") And (comp.Compare(mainObject, convertedMainObject) >= 0)) Or ((firstTwoChars = "=<" Or firstTwoChars = "<=") And (comp.Compare(mainObject, convertedMainObject) <= 0)) Then
                                    Return True
                                End If
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If
                If compareValue <> 1 And compareValue <> 2 And compareValue <> 3 Then 'minden egyéb esetre
                    ' When no operator decided, two strings match if the trimmed compareObject
                    ' occurs anywhere in the trimmed mainObject, ignoring case; "Hello World"
                    ' matches "world".
                    If mainObject.GetType Is GetType(String) And compareObject.GetType Is GetType(String) Then
                        'Special string compare
                        If InStr(LCase(Trim(toStr(mainObject, False))), LCase(Trim(toStr(compareObject, False))), CompareMethod.Text) > 0 Then
                            Return True
                        End If
                    End If
                Else 'programed string compare ON
                    Try
                        If isNumberType(mainObject) Then
                            'Special VB string compare
                            Dim dt As New DataTable
                            Dim result As Object = dt.Compute(toStr(mainObject, False) & toStr(compareObject, False), Nothing)
                            If Not IsNothing(result) Then
                                If result.GetType Is GetType(Boolean) Then
                                    Return CBool(result)
                                End If
                            End If
                        End If
                    Catch ex As Exception

                    End Try
                End If
            End If
        End If

        ' Last resort: strings are equal ignoring case and outer spaces; other values match by
        ' reference or after compareObject is converted to mainObject's type.
        If mainObject.GetType Is GetType(String) Then
            If LCase(Trim(toStr(mainObject, False))) = LCase(Trim(toStr(compareObject, False))) Then
                Return True
            End If
        Else
            Try
                If mainObject Is compareObject Then
                    Return True
                End If
            Catch ex As Exception
            End Try

            Try
                ' Example: Integer 5 and Long 5 are different boxed values, but toType turns the
                ' Long into Integer 5 and Object.Equals returns True.
                convertedCompareObject = toType(compareObject, mainObject.GetType)
                If Object.Equals(mainObject, convertedCompareObject) Then Return True
            Catch ex As Exception
            End Try
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns the bit index itself when that bit is set, else 0. Example: rights 5 (binary 101)
    ''' with numberOfRight 2 tests mask 4, which is set, so 2 comes back; numberOfRight 1 tests mask
    ''' 2 and gives 0.
    ''' </summary>
    Public Function getRight(ByVal rights As Integer, ByVal numberOfRight As Integer) As Integer
        Dim orgRight As Integer = numberOfRight
        numberOfRight = 2 ^ numberOfRight
        Dim curValue As Boolean = (numberOfRight And rights)
        If curValue Then Return orgRight

        Return 0
    End Function

    ''' <summary>
    ''' Nothing, and any value whose ToString is empty, counts as empty, which covers "" and DBNull;
    ''' an exception from ToString is swallowed and the value counts as not empty. toStr and many
    ''' other helpers build on this test.
    ''' </summary>
    Public Function isEmpty(ByVal testVariable As Object) As Boolean
        If IsNothing(testVariable) Then Return True
        Try
            If Len(testVariable.ToString) = 0 Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Assigns sourceObject to the caller's variable only when that variable is empty and the
    ''' source is not, so an existing value is never overwritten.
    ''' </summary>
    Public Sub setEmpty(ByRef targetObject As Object, ByVal sourceObject As Object)
        If isEmpty(targetObject) Then
            If Not isEmpty(sourceObject) Then
                Try
                    targetObject = sourceObject
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Joins each element's ToString with delimiter between them; the flag a is True only before
    ''' the first element, so no delimiter leads. A Nothing element throws on ToString.
    ''' </summary>
    Public Function joinArraylist(ByVal ArrayList As ArrayList, ByVal delimiter As String) As String
        Dim a As Boolean = True
        Dim v As Object
        Dim s As New StringBuilder

        For Each v In ArrayList
            If Not a Then
                s.Append(delimiter)
            Else
                a = False
            End If
            s.Append(v.ToString)
        Next
        Return s.ToString
    End Function

    ''' <summary>
    ''' Same joining pattern over the keys; Hashtable enumeration order is unspecified, so the order
    ''' of keys in the result is not stable.
    ''' </summary>
    Public Function joinKeys(ByVal hashTable As Hashtable, ByVal delimiter As String) As String
        Dim v As Object
        Dim s As New StringBuilder
        Dim a As Boolean = True


        For Each v In hashTable.Keys
            If Not a Then
                s.Append(delimiter)
            Else
                a = False
            End If
            s.Append(v.ToString)
        Next
        Return s.ToString
    End Function

    Public Function arrayToArrayList(ByVal array() As Object) As ArrayList
        Dim n As Integer
        Dim arrListTemp As New ArrayList

        For n = 0 To array.Length - 1
            arrListTemp.Add(array(n))
        Next

        Return arrListTemp
    End Function

    ''' <summary>
    ''' Builds a String array the size of the list; an empty list gives -1 as the upper bound, which
    ''' is a zero-length array. Elements are assigned through late-bound conversion to String.
    ''' </summary>
    Public Function arrayListToArray(ByVal arrList As ArrayList) As String()
        Dim n As Integer
        Dim arrTemp(arrList.Count - 1) As String

        For n = 0 To arrList.Count - 1
            arrTemp(n) = arrList(n)
        Next

        Return arrTemp
    End Function

    ''' <summary>
    ''' Creates an array of setType and converts each element with toType, so a value that neither
    ''' Convert.ChangeType nor toType's fallback handles throws out of this call.
    ''' </summary>
    Public Function arrayListToArray(ByVal arrList As ArrayList, ByVal setType As Type) As Object
        Dim n As Integer
        Dim arrayTemp As Array = Array.CreateInstance(setType, arrList.Count)

        For n = 0 To arrList.Count - 1
            arrayTemp.SetValue(toType(arrList(n), setType), n)
        Next

        Return arrayTemp
    End Function

    ''' <summary>
    ''' Converts each key with toType into an array of setType; positions follow Hashtable
    ''' enumeration, not insertion order.
    ''' </summary>
    Public Function hashTableKeysToArray(ByVal hashTable As Hashtable, ByVal setType As Type) As Object
        Dim arrayTemp As Array = Array.CreateInstance(setType, hashTable.Keys.Count)
        Dim n As Integer
        Dim i As Object
        n = 0
        For Each i In hashTable.Keys
            arrayTemp.SetValue(toType(i, setType), n)
            n += 1
        Next
        Return arrayTemp
    End Function

    ''' <summary>
    ''' Collects every key whose value matches value, by Object.Equals or, with isCaseIgnored, by
    ''' comparing lowercase text forms, under which Nothing and "" match each other. An empty
    ''' ArrayList means no match.
    ''' </summary>
    Public Function findHashtableKey(ByVal ht As Hashtable, ByVal value As Object, Optional ByVal isCaseIgnored As Boolean = False) As ArrayList
        Dim arr As New ArrayList, key As Object

        For Each key In ht.Keys
            If isCaseIgnored Then
                If LCase(toStr(ht.Item(key), False)) = LCase(toStr(value, False)) Then
                    arr.Add(key)
                End If
            Else
                If Object.Equals(ht.Item(key), value) Then
                    arr.Add(key)
                End If
            End If
        Next

        Return arr
    End Function

    ''' <summary>
    ''' Non-negative precision uses Math.Round, which rounds midpoints to even. Negative precision
    ''' rounds to tens, hundreds and so on: round(1234, -2) gives roundInteger 100, CInt(12.34) =
    ''' 12, result 1200; CInt also rounds 12.5 to 12, so 1250 gives 1200.
    ''' </summary>
    Public Function round(ByVal value As Double, ByVal roundPrecision As Integer) As Double
        Dim roundInteger As Integer
        If roundPrecision >= 0 Then
            value = Math.Round(value, roundPrecision)
        Else
            roundInteger = toInt(Math.Pow(10, Math.Abs(roundPrecision)))
            value = CInt(value / roundInteger) * roundInteger
        End If
        Return value
    End Function

    ''' <summary>
    ''' Uppercases only the first character and keeps the rest; Nothing or "" comes back as given.
    ''' </summary>
    Public Function UCase1st(ByVal text As String) As String
        If Len(toStr(text, False)) > 0 Then
            Return UCase(Left(text, 1)) + Mid(text, 2)
        End If
        Return text
    End Function

    ''' <summary>
    ''' Drops the first character and the first directory after it, then appends the separator.
    ''' Example: "/a/b/c" becomes "a/b/c", whose first "/" is at 2, so Mid from 3 gives "b/c" and
    ''' the result is "b/c/". A backslash is the separator unless the path contains "/".
    ''' </summary>
    Public Function omitFirstDir(ByVal dirPath As String) As String
        Dim dirLine As String
        If InStr(dirPath, "/") > 0 Then
            dirLine = "/"
        Else
            dirLine = "\"
        End If

        dirPath = Mid(dirPath, 2)
        ' When no separator follows, InStr returns 0 and Mid from 1 keeps the whole remainder:
        ' "/a" becomes "a/".
        dirPath = Mid(dirPath, InStr(dirPath, dirLine) + 1) & dirLine
        Return dirPath
    End Function

    ''' <summary>
    ''' Throws with propertyName in the message when propertyObject is Nothing; an empty string
    ''' passes.
    ''' </summary>
    Public Sub checkPropertyObject(ByVal propertyObject As Object, Optional ByVal propertyName As String = Nothing)
        If IsNothing(propertyObject) Then
            Throw New Exception("Property " & propertyName & " is not set!")
        End If
    End Sub

    ''' <summary>
    ''' Doubles single quotes unless decodeSecure is set: "O'Brien" becomes "O''Brien". With
    ''' decodeSecure and adEscapeChar False, doubled quotes are collapsed back to one; with both
    ''' True the text comes back unchanged.
    ''' </summary>
    Public Function sqlServerSecureString(ByVal query As String, Optional ByVal decodeSecure As Boolean = False, Optional ByVal adEscapeChar As Boolean = False) As String
        If adEscapeChar Then
            If Not decodeSecure Then
                query = Replace(query, "'", "''")
            End If
        Else
            If decodeSecure Then
                query = Replace(query, "''", "'")
            Else
                query = Replace(query, "'", "''")
            End If
        End If
        Return query
    End Function

    ''' <summary>
    ''' Removes one leading non-letter, then every character outside letters, digits and underscore.
    ''' Example: "1a-b c" loses "1", then "-" and the space, giving "abc"; the leading rule looks at
    ''' one character only, so "12ab" yields "2ab".
    ''' </summary>
    Public Function validSqlName(ByVal text As String) As String
        text = toStr(text, False)
        text = Regex.Replace(text, "^[^a-zA-Z]", "")
        text = Regex.Replace(text, "[^A-Za-z0-9_]*", "")

        Return text
    End Function

    ''' <summary>
    ''' Like validSqlName, but digits and underscore may lead, and additionalRegExString is placed
    ''' inside both character classes, so it must be text that is legal inside a regex character
    ''' class.
    ''' </summary>
    Public Function validName(ByVal text As String, Optional ByVal additionalRegExString As String = "") As String
        text = toStr(text, False)
        text = Regex.Replace(text, "^[^a-zA-Z0-9_" & additionalRegExString & "]", "")
        text = Regex.Replace(text, "[^A-Za-z0-9_" & additionalRegExString & "]*", "")

        Return text
    End Function

    ''' <summary>
    ''' Removes CR and LF characters wherever they occur, not only at the ends, then trims outer
    ''' spaces; lines are joined with nothing between them.
    ''' </summary>
    Public Function cleanCRLF(ByVal value As String) As String
        value = Replace(value, vbCrLf, "")
        value = Replace(value, vbCr, "")
        value = Replace(value, vbLf, "")
        value = Trim(value)

        Return value
    End Function

    Private Function sqlServerSecureHelper(ByVal query As String, ByVal checkChar As String) As String

        If toStr(query, False) = "" Then Return query

        Dim bytes As Byte() = Encoding.Convert(Encoding.Unicode, Encoding.ASCII, Encoding.Unicode.GetBytes(query))

        Dim asciiChars(Encoding.ASCII.GetCharCount(bytes, 0, bytes.Length)) As Char
        Encoding.ASCII.GetChars(bytes, 0, bytes.Length, asciiChars, 0)

        Dim asciText As String = New String(asciiChars)

        Dim secCountItemAscii As Integer = Len(asciText) - Len(Replace(asciText, checkChar, ""))
        Dim secCountItem As Integer = Len(query) - Len(Replace(query, checkChar, ""))

        If secCountItem <> secCountItemAscii Then Return asciText
        Return query
    End Function

    ''' <summary>
    ''' Reads key from the query string, since request type 0 is queryString; with
    ''' firstNotEmptyValue a comma-joined multi-value entry is reduced to its first non-empty part.
    ''' </summary>
    Public Function req(ByVal key As String, Optional ByVal firstNotEmptyValue As Boolean = False) As String
        If firstNotEmptyValue Then
            Return reqFirstNotEmptyValue(req(0, key))
        Else
            Return req(0, key)
        End If
    End Function

    ''' <summary>
    ''' Reads key from the current web request: its query string, a cookie's value, its form, or
    ''' for all the request's own lookup. An absent key gives "".
    ''' </summary>
    Public Function req(ByVal source As requestType, ByVal key As String) As String
        ' HttpContext.Current is Nothing outside a web request, so this works only while one is
        ' being handled.
        Dim request As System.Web.HttpRequest = System.Web.HttpContext.Current.Request
        Select Case source
            Case requestType.queryString
                Return toStr(request.QueryString(key), False)
            Case requestType.cookie
                If IsNothing(request.Cookies(key)) Then Return ""
                Return toStr(request.Cookies(key).Value, False)
            Case requestType.form
                Return toStr(request.Form(key), False)
            Case Else
                Return toStr(request(key), False)
        End Select
    End Function

    ''' <summary>
    ''' Splits a comma-joined value and keeps the first piece that is not empty. Example: ",5,7"
    ''' splits into "", "5" and "7" and gives "5". Pieces are not trimmed, so a lone space counts as
    ''' a value.
    ''' </summary>
    Private Function reqFirstNotEmptyValue(ByVal value As String) As String

        Dim valueArr() As String
        Dim firstValue, piece As String

        valueArr = Split(value, ",")
        firstValue = ""

        For Each piece In valueArr
            If Not toStr(piece, False) = "" And toStr(firstValue, False) = "" Then
                firstValue = piece
            End If
        Next

        Return firstValue
    End Function

    ''' <summary>
    ''' Decides whether a value means on. Empty input (Nothing, DBNull, "") counts as on and a
    ''' Boolean is returned as is; any other value is on unless its trimmed lowercase text starts
    ''' with one of the prefixes below.
    ''' </summary>
    Public Function IsON(ByVal testVariable As Object) As Boolean
        If toStr(testVariable, False) = "" Then Return True
        If testVariable.GetType Is GetType(Boolean) Then
            Return testVariable
        End If

        ' These are prefixes: "no" and "none" match "n", "unset" matches "un" and "0.5" matches
        ' "0", all giving False, while "10" and "yes" give True.
        Dim values As String = "0,off,false,n,un"
        Dim w As String
        Dim ar As String()

        ar = values.Split(",")
        Try
            Dim tmp As String = LCase(Trim(toStr(testVariable, False)))

            For Each w In ar
                If tmp.StartsWith(w) Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Mirror of IsON with its own word list: empty input counts as off and a Boolean is negated;
    ''' other text is off unless it starts with one of the prefixes below. IsON and IsOFF both
    ''' return True for empty input.
    ''' </summary>
    Public Function IsOFF(ByVal testVariable As Object) As Boolean
        If toStr(testVariable, False) = "" Then Return True
        If testVariable.GetType Is GetType(Boolean) Then
            If testVariable = True Then
                Return False
            Else
                Return True
            End If
        End If

        ' Example: "yes" and "one" (prefix "on") give False, while "off" does not start with "on"
        ' and gives True.
        Dim values As String = "1,on,true,yes,da,ja,si,avail"
        Dim w As String
        Dim ar As String()

        ar = values.Split(",")
        Try
            Dim tmp As String = LCase(Trim(testVariable.ToString))

            For Each w In ar
                If tmp.StartsWith(w) Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Return True
        End Try
    End Function

    Private Function Shuffle(ByVal org As Object) As Object
        If TypeOf org Is IList Then
            Dim ran As New Random
            Dim lst As IList = TryCast(org, IList)
            Dim i As Integer = lst.Count
            While System.Threading.Interlocked.Decrement(i) >= 0
                Dim j As Integer = ran.Next(lst.Count)
                Dim val As Object = lst(i)
                lst(i) = lst(j)
                lst(j) = val
            End While
            Return lst
        Else
            Return org
        End If
    End Function

    ''' <summary>
    ''' Builds allLettersCount random lowercase letters and adds a space after a letter with a
    ''' chance of about 1 in randomWordLengt; spaces do not count toward the letter total. A count
    ''' of 0 or less is replaced by a random 1 to 11, and randomWordLengt 0 turns spaces off.
    ''' </summary>
    Public Function randWords(Optional ByVal allLettersCount As Integer = 1, Optional ByVal randomWordLengt As Integer = 7) As String
        Dim sb As New StringBuilder
        Randomize()

        If allLettersCount <= 0 Then allLettersCount = CInt(Rnd() * 10) + 1
        For n As Integer = 1 To allLettersCount
            ' Rnd is in [0, 1), so CInt(Rnd * 25) lands in 0 to 25, and adding 97 gives the
            ' character codes of "a" through "z".
            sb.Append(Chr(CInt(Rnd() * 25) + 97))
            If Rnd() * randomWordLengt < 1 And Not randomWordLengt = 0 Then
                ' A single-letter request never gets a space.
                If allLettersCount <> 1 Then sb.Append(" ")
            End If
        Next

        Return sb.ToString
    End Function

    ''' <summary>
    ''' True when obj's type exposes a public property of exactly this name, as Type.GetProperty
    ''' finds it; fields do not count, and Nothing gives False.
    ''' </summary>
    Public Function isProperty(ByVal obj As Object, ByVal propertyName As String) As Boolean
        If IsNothing(obj) Then Return False

        Dim tmpPropertyInfo As PropertyInfo = obj.GetType.GetProperty(propertyName)
        If IsNothing(tmpPropertyInfo) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Writes a public property when isProperty finds one, otherwise a public field of that name; a
    ''' name that is neither leaves objField Nothing, and the SetValue call throws.
    ''' </summary>
    Public Sub setProperty(ByVal targetObject As Object, ByVal propertyName As String, ByVal value As Object)
        Dim objType As Type = targetObject.GetType

        If isProperty(targetObject, propertyName) Then
            'set pulic property
            Dim objProperty As PropertyInfo = objType.GetProperty(propertyName)
            objProperty.SetValue(targetObject, value, Nothing)
        Else
            Dim objField As FieldInfo = objType.GetField(propertyName)
            objField.SetValue(targetObject, value)
        End If

    End Sub

    ''' <summary>
    ''' Copies public field and property values from sourceObject to targetObject by reflection.
    ''' limitToNamedList and skipFromNamedList are comma lists of member names compared
    ''' case-insensitively; copyNamedRuleList holds "source,target" pairs separated by ";" that send
    ''' a source member to a differently named target member. Each member is copied inside its own
    ''' Try, so a failing member is skipped and the rest still copy.
    ''' </summary>
    Public Sub copyObjectData(ByVal sourceObject As Object, ByVal targetObject As Object, Optional ByVal limitToNamedList As String = Nothing, Optional ByVal skipFromNamedList As String = Nothing, Optional ByVal copyNamedRuleList As String = Nothing, Optional ByVal copyObjectFields As Boolean = True, Optional ByVal copyObjectProperties As Boolean = True)

        Dim objTypeInfo As Type = sourceObject.GetType
        Dim objTypeSourceInfo As Type = targetObject.GetType
        Dim sourceField As FieldInfo
        Dim targetField As FieldInfo
        Dim copyThis As Boolean
        ' Lowercased with spaces removed, so "Name, Id" matches members name and id; the list is
        ' consulted only when limitToNamedList is not empty.
        Dim limitToNamedListArr() As String = toStr(Replace(LCase(limitToNamedList), " ", ""), False).Split(",")

        Dim objProperty As PropertyInfo
        Dim sourceProperty As PropertyInfo
        Dim targetProperty As PropertyInfo
        Dim rules() As String
        Dim rule() As String
        Dim skipFromNamedListArr() As String
        Dim copyNamedRules As Hashtable = New Hashtable

        skipFromNamedListArr = toStr(Replace(LCase(skipFromNamedList), " ", ""), False).Split(",")

        rules = Split(copyNamedRuleList, ";")

        For Each rule1 As String In rules
            rule = Split(rule1, ",")
            ' Rule source names go into a case-sensitive Hashtable, so a rule is picked up only
            ' when its source name matches the member name's case exactly, even though the inner
            ' loop compares in lowercase. Duplicates are ignored here because the table only marks
            ' which members have rules; the loop below applies every rule for the member, so one
            ' source can feed several targets.
            If rule.Length > 1 And Not copyNamedRules.ContainsKey(rule(0)) Then
                copyNamedRules.Add(rule(0), Nothing)
            End If
        Next

        If copyObjectFields Then
            For Each objField As FieldInfo In sourceObject.GetType.GetFields()
                Try
                    copyThis = True
                    If Not isEmpty(limitToNamedList) Then
                        If Array.IndexOf(limitToNamedListArr, LCase(objField.Name)) < 0 Then
                            copyThis = False
                        End If
                    End If

                    If Not isEmpty(skipFromNamedList) Then
                        If Array.IndexOf(skipFromNamedListArr, LCase(objField.Name)) > -1 Then copyThis = False
                    End If

                    If copyThis Then
                        sourceField = objTypeInfo.GetField(objField.Name)
                        If copyNamedRules.ContainsKey(objField.Name) Then
                            For Each rule1 As String In rules
                                rule = Split(rule1, ",")
                                If rule.Length > 1 Then
                                    If LCase(rule(0)) = LCase(objField.Name) Then
                                        Try
                                            ' The target field is looked up by the rule's name
                                            ' exactly as written; if none exists, GetField returns
                                            ' Nothing and the inner Try skips this rule.
                                            targetField = objTypeSourceInfo.GetField(rule(1))
                                            targetField.SetValue(targetObject, sourceField.GetValue(sourceObject))

                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                            Next
                        Else
                            ' The source type's FieldInfo is applied to targetObject, which
                            ' succeeds only when the target is of the source's type or derives
                            ' from it; for other types the exception is caught and the field is
                            ' skipped.
                            sourceField.SetValue(targetObject, sourceField.GetValue(sourceObject))
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        End If

        If copyObjectProperties Then
            ' Properties follow the same filters and rules; a read-only or indexed property throws
            ' on GetValue or SetValue, and the catch skips it.
            For Each objProperty In sourceObject.GetType.GetProperties()
                Try
                    copyThis = True
                    If Not isEmpty(limitToNamedList) Then
                        If Array.IndexOf(limitToNamedListArr, LCase(objProperty.Name)) < 0 Then copyThis = False
                    End If

                    If Not isEmpty(skipFromNamedList) Then
                        If Array.IndexOf(skipFromNamedListArr, LCase(objProperty.Name)) > -1 Then copyThis = False
                    End If

                    If copyThis Then
                        sourceProperty = objTypeInfo.GetProperty(objProperty.Name)
                        ' The value is read once, before any rule runs, and reused for every
                        ' target the rules name.
                        Dim propertyValue As Object = sourceProperty.GetValue(sourceObject, Nothing)
                        If copyNamedRules.ContainsKey(objProperty.Name) Then
                            For Each rule1 As String In rules
                                rule = Split(rule1, ",")
                                If rule.Length > 1 Then
                                    If LCase(rule(0)) = LCase(objProperty.Name) Then
                                        Try
                                            targetProperty = objTypeSourceInfo.GetProperty(rule(1))
                                            targetProperty.SetValue(targetObject, propertyValue, Nothing)
                                        Catch ex As Exception
                                        End Try
                                    End If
                                End If
                            Next
                        Else
                            sourceProperty.SetValue(targetObject, propertyValue, Nothing)
                        End If
                    End If
                Catch ex As Exception
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Shuffles the list in place: each position i swaps with a random position from i to the end,
    ''' the forward Fisher–Yates pattern. A new Random seeded from the clock is created on each
    ''' call.
    ''' </summary>
    Public Sub shuffleArrayList(ByRef al As ArrayList)
        Dim ran As New Random
        Dim i, rn As Integer
        Dim o As Object

        For i = 0 To al.Count - 1
            o = al(i)
            rn = ran.Next(al.Count - i) + i
            al(i) = al(rn)
            al(rn) = o
        Next
    End Sub

    ''' <summary>
    ''' Subtracts the time-of-day ticks, leaving midnight of the same day with the same Kind.
    ''' </summary>
    Public Function getDateOnly(ByVal fullDatum As DateTime) As DateTime
        Return fullDatum.AddTicks(-fullDatum.TimeOfDay.Ticks)
    End Function

    ''' <summary>
    ''' Converts value to myType with Convert.ChangeType and, when that throws, retries with a
    ''' Visual Basic CType chosen by matching myType.Name against DbType member names. Example: a
    ''' Guid string makes ChangeType throw, and the Guid case then builds New Guid from the text.
    ''' Nothing yields Nothing, and a type name with no matching case throws.
    ''' </summary>
    Public Function toType(ByVal value As Object, ByVal myType As Type) As Object
        Dim retObj As Object = Nothing
        Try
            retObj = Convert.ChangeType(value, myType)
        Catch ex As Exception
            If Not IsNothing(value) Then
                If value.GetType Is GetType(String) Then value = toStr(value, True)

                Dim typetext As String = myType.Name
                ' A case is taken when myType.Name equals the DbType member name, as Int32, Guid
                ' or Decimal do for their CLR types; CType then applies Visual Basic conversion
                ' rules, which read strings under the current culture.
                Select Case typetext
                    Case DbType.AnsiString.ToString, DbType.AnsiStringFixedLength.ToString, DbType.String.ToString, DbType.StringFixedLength.ToString
                        retObj = CType(value, String)
                    Case DbType.Binary.ToString
                        retObj = CType(value, Array)
                    Case DbType.Boolean.ToString
                        retObj = CType(value, Boolean)
                    Case DbType.Byte.ToString
                        retObj = CType(value, Byte)
                    Case DbType.Currency.ToString
                        retObj = CType(value, Double)
                    Case DbType.Date.ToString
                        retObj = CType(value, Date)
                    Case DbType.DateTime.ToString
                        retObj = CType(value, DateTime)
                    Case DbType.Decimal.ToString
                        retObj = CType(value, Decimal)
                    Case DbType.Double.ToString
                        retObj = CType(value, Double)
                    Case DbType.Guid.ToString
                        retObj = New System.Guid(toStr(value, False))
                    Case DbType.Int16.ToString
                        retObj = CType(value, Short)
                    Case DbType.Int32.ToString
                        retObj = CType(value, Integer)
                    Case DbType.Int64.ToString
                        retObj = CType(value, Long)
                    Case DbType.Object.ToString
                        retObj = value
                    Case DbType.SByte.ToString
                        retObj = CType(value, SByte)
                    Case DbType.Single.ToString
                        retObj = CType(value, Single)
                    Case DbType.Time.ToString
                        retObj = CType(value, TimeSpan)
                    Case DbType.UInt16.ToString
                        retObj = CType(value, UInt16)
                    Case DbType.UInt32.ToString
                        retObj = CType(value, UInt32)
                    Case DbType.UInt64.ToString
                        retObj = CType(value, UInt64)
                    Case DbType.VarNumeric.ToString
                        retObj = CType(value, Decimal)
                    Case DbType.Xml.ToString
                        retObj = CType(value, Xml.XmlDocument)
                    Case Else
                        ' Reached when no case name matches; with a Nothing value the whole Select
                        ' is skipped and Nothing is returned instead.
                        Throw New Exception("Datatype alternative conversion fail.")
                End Select
            End If
        End Try

        Return retObj
    End Function

    ''' <summary>
    ''' Returns "" for anything isEmpty treats as empty, otherwise ToString; isNewInstance asks
    ''' String.Copy for a distinct string object with the same text.
    ''' </summary>
    Public Function toStr(ByVal textIn As Object, Optional ByVal isNewInstance As Boolean = False) As String
        If Not isEmpty(textIn) Then
            If isNewInstance Then
                Return String.Copy(textIn.ToString)
            Else
                Return textIn.ToString
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' CInt with a 0 fallback: CInt rounds halves to even, so "2.5" gives 2 and 3.5 gives 4, and
    ''' input that cannot convert or overflows Integer gives 0.
    ''' </summary>
    Public Function toInt(ByVal [int] As Object) As Integer
        Try
            Return CInt([int])
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Parses the trimmed text of number as Decimal under the current culture and returns
    ''' defaultNum when that text is empty or does not parse.
    ''' </summary>
    Public Function defaultNumber(ByVal number As Object, ByVal defaultNum As Decimal) As Decimal
        Dim numStr As String = Trim(toStr(number))
        If numStr <> "" Then
            Try
                defaultNum = CDec(numStr)
            Catch
            End Try
        End If
        Return defaultNum
    End Function

    ''' <summary>
    ''' Convert.ToInt16 parses strings strictly as integers, so unlike toInt the text "2.5" gives 0;
    ''' numeric inputs are rounded, and anything outside -32768 to 32767 gives 0.
    ''' </summary>
    Public Function toInt16(ByVal [int] As Object) As Int16
        Try
            Return Convert.ToInt16([int])
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' CLng with a 0 fallback for input that cannot convert or overflows Long.
    ''' </summary>
    Public Function toLng(ByVal lng As Object) As Long
        Try
            Return CLng(lng)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' CDbl with a 0 fallback; strings are read under the current culture, so the decimal separator
    ''' depends on it.
    ''' </summary>
    Public Function toDbl(ByVal dbl As Object) As Double
        Try
            Return CDbl(dbl)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Accepts only the sortable layouts: "s" is yyyy-MM-ddTHH:mm:ss and "u" is yyyy-MM-dd
    ''' HH:mm:ssZ. Anything else, Nothing included, fails to parse.
    ''' </summary>
    Public Function toDate(ByVal dateString As String) As Date
        Dim formats() As String = {"u", "s"}
        Try
            Return DateTime.ParseExact(dateString, formats, System.Threading.Thread.CurrentThread.CurrentCulture, Globalization.DateTimeStyles.NoCurrentDateDefault)
        Catch ex As Exception
            ' Nothing as a Date is the default value, DateTime.MinValue, which callers have to
            ' read as failure.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' CBool with False as fallback: "True" and "False" text and nonzero numbers convert, while
    ''' text such as "yes" throws and becomes False.
    ''' </summary>
    Public Function toBool(ByVal [bool] As Object) As Boolean
        Try
            Return CBool([bool])
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Deletes runs of searchString of length initialSize, then half that, and so on down to 2,
    ''' using integer halving; StrDup repeats only the first character of searchString. With the
    ''' default 10 the lengths are 10, 5 and 2: seven spaces lose a run of 5 and then the pair,
    ''' leaving none, while three spaces lose a pair and keep one.
    ''' </summary>
    Public Function removeRepetitionText(ByVal text As String, Optional ByVal searchString As String = " ", Optional ByVal initialSize As Integer = 10) As String
        Dim str As String

        While initialSize > 1
            str = StrDup(initialSize, searchString)
            While InStr(text, str) > 0
                text = Replace(text, str, "")
            End While
            initialSize = initialSize \ 2
        End While

        Return text
    End Function

    ''' <summary>
    ''' Pads or cuts textIn to exactly length characters. Shorter text is padded with the first
    ''' character of addChar in front, or behind with operateSuffix: fixLength("7", 3, "0") gives
    ''' "007". Longer text keeps its last characters, or its first with operateSuffix: "12345" cut
    ''' to 3 gives "345" or "123". extendOnly returns longer text untouched.
    ''' </summary>
    Public Function fixLength(ByVal textIn As String, ByVal length As Integer, Optional ByVal addChar As String = "_", Optional ByVal extendOnly As Boolean = False, Optional ByVal operateSuffix As Boolean = False) As String
        Dim text As String
        Dim len1 As Integer

        len1 = Len(textIn)
        If len1 < length Then
            If operateSuffix Then
                text = textIn & StrDup(length - len1, addChar)
            Else
                text = StrDup(length - len1, addChar) & textIn
            End If
            Return text
        ElseIf len1 = length Or extendOnly Then
            Return textIn
        Else
            If operateSuffix Then
                Return Left(textIn, length)
            Else
                Return Right(textIn, length)
            End If
        End If
    End Function

    ''' <summary>
    ''' Shortens text longer than maxLenght to that many characters and appends extendedText, so the
    ''' result can be longer than maxLenght. With breakOnLastSpace the cut moves back to the last
    ''' space, or failing that the last "&amp;nbsp;", inside the kept part.
    ''' </summary>
    Public Function continueStr(ByVal textIn As Object, Optional ByVal maxLenght As Integer = 100, Optional ByVal extendedText As String = "...", Optional ByVal breakOnLastSpace As Boolean = False) As String
        Dim retStr As String
        Dim lastEmptyPos As Integer
        Dim text As String = toStr(textIn, False)

        If text.Length > maxLenght Then
            retStr = text.Substring(0, maxLenght)
            If breakOnLastSpace = False Then
                Return retStr & extendedText
            Else
                ' InStrRev is 1-based, so subtracting 1 gives the number of characters before the
                ' space. Example: "hello big world" with maxLenght 10 keeps "hello big ", the
                ' space is at 10, and the result is "hello big...". A space at position 1 gives 0
                ' and counts as none found.
                lastEmptyPos = InStrRev(retStr, " ") - 1
                If lastEmptyPos <= 0 Then
                    lastEmptyPos = InStrRev(retStr, "&nbsp;") - 1
                End If
                If lastEmptyPos <= 0 Then
                    Return retStr & extendedText
                Else
                    Return retStr.Substring(0, lastEmptyPos) & extendedText
                End If
            End If
        Else
            Return text
        End If
    End Function

    ''' <summary>
    ''' Reads number under originalCultureID and writes it under newCultureID. Example: "1,5" read
    ''' under a culture with a comma decimal separator becomes 1.5 and is written as "1.5" under a
    ''' culture with a dot separator. Returns "" if parsing fails or newCultureID is invalid; an
    ''' invalid originalCultureID throws before anything changes.
    ''' </summary>
    Public Function convertCultureNumber(ByVal number As String, ByVal originalCultureID As Integer, ByVal newCultureID As Integer) As String
        Dim numDbl As Double
        Dim retStr As String = ""

        Dim oldCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(originalCultureID, False)
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Try
            ' The implicit String-to-Double conversion parses with the thread culture, which is
            ' why originalCultureID is installed first.
            numDbl = number
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(newCultureID, False)
            System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

            retStr = numDbl.ToString
        Catch ex As Exception
        End Try

        ' After the Try, whether it succeeded or not, the entry CurrentCulture is put back and
        ' CurrentUICulture is set to that same culture.
        System.Threading.Thread.CurrentThread.CurrentCulture = oldCulture
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Return retStr
    End Function

    ''' <summary>
    ''' Formats number with its own ToString under newCultureID; the culture from originalCultureID
    ''' is replaced before use, so only newCultureID shapes the result, though an invalid
    ''' originalCultureID still throws.
    ''' </summary>
    Public Function convertNumberToCultureString(ByVal number As Object, ByVal originalCultureID As Integer, ByVal newCultureID As Integer) As String
        Dim retStr As String = ""

        Dim oldCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(originalCultureID, False)
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(newCultureID, False)
            System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

            retStr = number.ToString
        Catch ex As Exception
        End Try

        System.Threading.Thread.CurrentThread.CurrentCulture = oldCulture
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Return retStr
    End Function

    ''' <summary>
    ''' Parses number as Double under originalCultureID and returns 0 when it does not parse; the
    ''' switch to newCultureID comes after parsing, so the returned Double does not depend on it.
    ''' </summary>
    Public Function convertCultureNumberToDouble(ByVal number As String, ByVal originalCultureID As Integer, ByVal newCultureID As Integer) As Double
        Dim retDouble As Double

        Dim oldCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(originalCultureID, False)
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Try
            retDouble = number
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(newCultureID, False)
            System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Catch ex As Exception
        End Try

        System.Threading.Thread.CurrentThread.CurrentCulture = oldCulture
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Return retDouble
    End Function

    ''' <summary>
    ''' Single counterpart of convertCultureNumberToDouble, with 0 on failure.
    ''' </summary>
    Public Function convertCultureNumberToSingle(ByVal number As String, ByVal originalCultureID As Integer, ByVal newCultureID As Integer) As Single
        Dim retSingle As Single

        Dim oldCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(originalCultureID, False)
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Try
            retSingle = number
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(newCultureID, False)
            System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Catch ex As Exception
        End Try

        System.Threading.Thread.CurrentThread.CurrentCulture = oldCulture
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Return retSingle
    End Function

    ''' <summary>
    ''' Installs lcid as both culture and UI culture for the current thread and returns the previous
    ''' culture's LCID, so a caller can restore it with a second call that passes the returned
    ''' value.
    ''' </summary>
    Public Function changeThreadCulture(ByVal lcid As Integer) As Integer
        Dim retLCID As Integer = System.Threading.Thread.CurrentThread.CurrentCulture.LCID
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(lcid, False)
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Return retLCID
    End Function

    ''' <summary>
    ''' Formats datum with strFormat under newCultureID, "d" being the short date pattern; returns
    ''' "" if the format string is rejected.
    ''' </summary>
    Public Function convertDateToCultureString(ByVal datum As DateTime, ByVal originalCultureID As Integer, ByVal newCultureID As Integer, Optional ByVal strFormat As String = "d") As String
        Dim retStr As String = ""

        Dim oldCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(originalCultureID, False)
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Try
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(newCultureID, False)
            System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

            retStr = datum.ToString(strFormat)
        Catch ex As Exception
        End Try

        System.Threading.Thread.CurrentThread.CurrentCulture = oldCulture
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Return retStr
    End Function

    ''' <summary>
    ''' Parses datum with DateTime.Parse under originalCultureID, then formats it under
    ''' newCultureID, so day and month order follows the source culture on the way in and the target
    ''' culture on the way out; returns "" when parsing fails.
    ''' </summary>
    Public Function convertCultureDate(ByVal datum As String, ByVal originalCultureID As Integer, ByVal newCultureID As Integer, Optional ByVal strFormat As String = "d") As String
        Dim retStr As String = ""
        Dim datumDate As DateTime

        Dim oldCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(originalCultureID, False)
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Try
            datumDate = DateTime.Parse(datum)
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(newCultureID, False)
            System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

            retStr = datumDate.ToString(strFormat)
        Catch ex As Exception
        End Try

        System.Threading.Thread.CurrentThread.CurrentCulture = oldCulture
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Return retStr
    End Function

    ''' <summary>
    ''' Parses datum under originalCultureID; a failed parse returns DateTime.MinValue, the default
    ''' of datumDate.
    ''' </summary>
    Public Function convertCultureDateToDate(ByVal datum As String, ByVal originalCultureID As Integer, ByVal newCultureID As Integer) As DateTime
        Dim datumDate As DateTime

        Dim oldCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(originalCultureID, False)
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Try
            datumDate = DateTime.Parse(datum)
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(newCultureID, False)
            System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Catch ex As Exception
        End Try

        System.Threading.Thread.CurrentThread.CurrentCulture = oldCulture
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Return datumDate
    End Function

    ''' <summary>
    ''' Like convertCultureNumber but written with the "c" format, so the target culture's currency
    ''' symbol and decimal digits are used.
    ''' </summary>
    Public Function convertCultureCurrency(ByVal number As String, ByVal originalCultureID As Integer, ByVal newCultureID As Integer) As String
        Dim numDbl As Double
        Dim retStr As String = ""

        Dim oldCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(originalCultureID, False)
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Try
            numDbl = number
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo(newCultureID, False)
            System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

            retStr = numDbl.ToString("c")
        Catch ex As Exception
        End Try

        System.Threading.Thread.CurrentThread.CurrentCulture = oldCulture
        System.Threading.Thread.CurrentThread.CurrentUICulture = System.Threading.Thread.CurrentThread.CurrentCulture

        Return retStr
    End Function

    ''' <summary>
    ''' Loads the text into an XmlDocument and reports whether it parsed; "" and Nothing count as
    ''' valid because "=" treats Nothing as equal to "".
    ''' </summary>
    Public Function isValidXML(ByVal xmlString As String) As Boolean
        If xmlString = "" Then Return True

        Dim xmlDoc As New Xml.XmlDocument
        ' With no resolver, external DTDs or entities are not fetched during the check.
        xmlDoc.XmlResolver = Nothing
        Try
            xmlDoc.LoadXml(xmlString)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Exact runtime type check: a derived type does not count, and Nothing makes GetType throw,
    ''' which is caught and gives False.
    ''' </summary>
    Public Function isType(ByVal value As Object, ByVal type As System.Type) As Boolean
        Try
            If value.GetType Is type Then Return True
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' True only for the listed integral and floating types, by exact type; Boolean, Char, enums
    ''' and Nothing give False.
    ''' </summary>
    Public Function isNumberType(ByVal obj As Object) As Boolean
        Try
            If obj.GetType Is GetType(Decimal) Or _
               obj.GetType Is GetType(Int16) Or _
               obj.GetType Is GetType(Int32) Or _
               obj.GetType Is GetType(Int64) Or _
               obj.GetType Is GetType(UInt16) Or _
               obj.GetType Is GetType(UInt32) Or _
               obj.GetType Is GetType(UInt64) Or _
               obj.GetType Is GetType(Single) Or _
               obj.GetType Is GetType(Double) Or _
               obj.GetType Is GetType(SByte) Or _
               obj.GetType Is GetType(Byte) Then
                Return True
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Formats numbers and DateTimes with strformat in formatCulture; numbers are first turned into
    ''' Decimal, so a Single or Double beyond Decimal's range throws OverflowException. Other values
    ''' and Nothing go through toStr.
    ''' </summary>
    Public Function formatText(ByVal strformat As String, ByVal value As Object, ByVal formatCulture As Globalization.CultureInfo) As String
        If Not IsNothing(value) Then
            If isNumberType(value) Then
                Return CDec(value).ToString(strformat, formatCulture.NumberFormat)
            ElseIf value.GetType Is GetType(DateTime) Then
                Dim valueDateTime As DateTime = DirectCast(value, DateTime)
                If valueDateTime.TimeOfDay.Ticks = 0 And isEmpty(strformat) Then
                    Return CDate(value).ToString(strformat, formatCulture.DateTimeFormat)
                Else
                    Return valueDateTime.ToString(strformat, formatCulture.DateTimeFormat)
                End If
            Else
                Return toStr(value, False)
            End If
        Else
            Return toStr(value, False)
        End If
    End Function

    ''' <summary>
    ''' Looks up a MIME type in the Windows registry: each subkey under HKEY_CLASSES_ROOT
    ''' MIME\Database\Content Type is a MIME type name, and its Extension value is compared with the
    ''' file's lowercase extension, dot included. The first match in enumeration order wins; no
    ''' match gives defaultMimeType.
    ''' </summary>
    Public Function GetMIMEType(ByVal filepath As String, Optional ByVal defaultMimeType As String = "text/plain") As String
        Dim regKey As RegistryKey
        Dim mtKey As RegistryKey

        Dim extension As String
        Dim mimeType As String
        Dim fi As FileInfo

        regKey = Registry.ClassesRoot
        ' FileInfo is used only to take the extension from the path; the file does not have to
        ' exist.
        fi = New FileInfo(filepath)
        extension = LCase(fi.Extension)

        Using contentTypes As RegistryKey = regKey.OpenSubKey("MIME\Database\Content Type")
            For Each mimeType In contentTypes.GetSubKeyNames
                mtKey = regKey.OpenSubKey("MIME\Database\Content Type\" & mimeType)
                Using mtKey
                    If LCase(toStr(mtKey.GetValue("Extension"), False)) = extension Then
                        Return mimeType
                    End If
                End Using
            Next
        End Using

        Return defaultMimeType
    End Function
    ''' <summary>
    ''' Chooses the culture for formatText: an LCID of 0 or less, or one that CultureInfo rejects,
    ''' falls back to the current thread culture.
    ''' </summary>
    Public Function formatText(ByVal strformat As String, ByVal value As Object, Optional ByVal LCID As Integer = 0) As String
        Dim cc As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        If LCID > 0 Then
            Try
                cc = New System.Globalization.CultureInfo(LCID)
            Catch ex As Exception
                cc = Threading.Thread.CurrentThread.CurrentCulture
            End Try
        End If
        Return formatText(strformat, value, cc)
    End Function

    ''' <summary>
    ''' True when both values name the same moment to the second: dateTimeObj goes through CDate and
    ''' a round trip in the "s" format, which drops fractions of a second, while stringDate is
    ''' parsed under the current culture. A stringDate with fractional seconds therefore does not
    ''' match.
    ''' </summary>
    Public Function compareStringDate(ByVal stringDate As String, ByVal dateTimeObj As Object) As Boolean


        Dim dat1 As DateTime = CDate(dateTimeObj)
        Dim dat2 As DateTime = DateTime.Parse(stringDate)

        dat1 = DateTime.Parse(dat1.ToString("s"))

        Return DateTime.Compare(dat1, dat2) = 0
    End Function

    Public Function lf() As String
        Return vbLf
    End Function

    ''' <summary>
    ''' StrDup with a count of 0 gives "".
    ''' </summary>
    Public Function lf(ByVal repeat As Integer) As String
        Return StrDup(repeat, ControlChars.Lf)
    End Function

    ''' <summary>
    ''' Replaces text with a friendlier message when it contains a known pattern; customErrorList
    ''' holds "pattern=message" entries separated by line breaks or ";". Entries are tried in order
    ''' and each match replaces the whole text, so a later entry can still match the replacement.
    ''' With a cache, results are stored under the hash of the original text and returned straight
    ''' from it on later calls.
    ''' </summary>
    Public Function customErrorsReplaceText(ByVal text As String, ByVal customErrorList As String, Optional ByVal cache As Hashtable = Nothing, Optional ByVal primaryListSeparator As String = vbCr, Optional ByVal secondaryListSeparator As String = ";", Optional ByVal textSeparator As String = "=") As String
        If isEmpty(customErrorList) Or isEmpty(text) Then Return text
        Dim cacheKey As Integer = 0
        If Not IsNothing(cache) Then
            cacheKey = toStr(text, False).GetHashCode
            If cache.ContainsKey(cacheKey) Then
                Return toStr(cache.Item(cacheKey))
            End If
        End If

        Dim n As String
        Dim arr() As String
        ' With the default line separator, CRLF and lone LF are first turned into CR, so all three
        ' line-ending styles split alike.
        If primaryListSeparator = vbCr Then
            customErrorList = Replace(customErrorList, vbCrLf, primaryListSeparator)
            customErrorList = Replace(customErrorList, vbLf, primaryListSeparator)
        End If

        ' The secondary separator is folded into the primary one, so ";" and line breaks both end
        ' an entry, and a message cannot contain ";".
        customErrorList = Replace(customErrorList, secondaryListSeparator, primaryListSeparator)
        arr = Split(customErrorList, primaryListSeparator)

        For Each n In arr
            Dim answerArr() As String = Split(n, textSeparator)
            If answerArr.Length >= 2 Then
                ' InStr finds an empty pattern at position 1 of any non-empty text, so blank
                ' patterns are skipped to keep them from matching everything.
                If Len(Trim(answerArr(0))) > 0 Then
                    ' Rejoining and cutting after the first separator keeps any "=" inside the
                    ' message. Example: entry "timeout=a=b" splits into three parts and rejoins to
                    ' "timeout=a=b", and Mid from 9 gives "a=b".
                    If InStr(text, answerArr(0)) > 0 Then text = Mid(Join(answerArr, textSeparator), Len(answerArr(0) & textSeparator) + 1)
                End If
            End If
        Next
        ' Only the first result per key is stored, so a cached entry is not replaced by later
        ' calls.
        If Not IsNothing(cache) Then
            If Not cache.ContainsKey(cacheKey) Then
                cache.Add(cacheKey, text)
            End If
        End If
        Return text
    End Function

    ''' <summary>
    ''' Returns text repeated count times, or "" when count is below 1; above 5 repetitions a
    ''' StringBuilder is used and smaller counts concatenate directly, with the same result.
    ''' </summary>
    Public Function repeat(ByVal count As Integer, ByVal text As String) As String
        If count < 1 Then Return ""

        If count > 5 Then
            Dim sb As New StringBuilder
            For n = 1 To count
                sb.Append(text)
            Next
            Return sb.ToString
        Else
            Dim sb As String = ""
            For n = 1 To count
                sb &= text
            Next
            Return sb
        End If
    End Function

    ''' <summary>
    ''' Module-level, so one cache of LCID to lowercase culture name serves every caller and thread
    ''' in the process.
    ''' </summary>
    Private _cultureNames As Hashtable = New Hashtable
    ''' <summary>
    ''' Matches culture names ignoring case and outer spaces, and caches LCID to lowercased name in
    ''' _cultureNames, which getCulture shares. Unknown names and Nothing give 0.
    ''' </summary>
    Public Function getCultureID(ByVal culture As String) As Integer
        If IsNothing(culture) Then Return 0

        ' The cache is scanned first, by value; a miss falls through to the full list from
        ' CultureInfo.GetCultures.
        For Each key As Integer In _cultureNames.Keys
            If _cultureNames.Item(key).ToString = culture.ToLower.Trim Then Return key
        Next

        For Each c As Globalization.CultureInfo In Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.AllCultures)
            Try
                If culture.Trim.ToLower = c.ToString.ToLower Then
                    ' An LCID already cached under another name is overwritten, so when two names
                    ' share one LCID the cache holds the one most recently matched, and getCulture
                    ' returns that.
                    If _cultureNames.ContainsKey(c.LCID) Then
                        _cultureNames.Item(c.LCID) = c.ToString.ToLower
                    Else
                        Try
                            _cultureNames.Add(c.LCID, c.ToString.ToLower)
                        Catch ex As Exception
                        End Try
                    End If
                    Return c.LCID
                End If
            Catch ex As Exception
            End Try
        Next

        Return 0
    End Function

    ''' <summary>
    ''' Returns the lowercase culture name for cultureID from the cache or, on a miss, from the
    ''' first culture in GetCultures with that LCID, which is then cached; an unknown ID gives
    ''' Nothing.
    ''' </summary>
    Public Function getCulture(ByVal cultureID As Integer) As String
        If _cultureNames.ContainsKey(cultureID) Then
            Return _cultureNames.Item(cultureID).ToString
        End If

        For Each c As Globalization.CultureInfo In Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.AllCultures)
            If cultureID = c.LCID Then
                _cultureNames.Add(c.LCID, c.ToString.ToLower)
                Return c.ToString.ToLower
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Copies the first dimension, from index 0 through GetUpperBound(0), into a new ArrayList; an
    ''' empty array gives an empty list.
    ''' </summary>
    Public Function copyArrayToArrayList(ByVal arr As Array) As ArrayList
        Dim retArrList As New ArrayList
        For n = 0 To arr.GetUpperBound(0)
            retArrList.Add(arr.GetValue(n))
        Next
        Return retArrList
    End Function

    ''' <summary>
    ''' Directory name for global resources; when unset or "" it reads as "App_GlobalResources", and
    ''' setting "" brings that default back.
    ''' </summary>
    Public Property globalResourcesDir() As String
        Get
            If toStr(_globalResourcesDir, False) = "" Then _globalResourcesDir = "App_GlobalResources"
            Return _globalResourcesDir
        End Get
        Set(ByVal value As String)
            ' Assignment is skipped when the new name equals the current one ignoring case and
            ' outer spaces, so the stored spelling stays as first set.
            If LCase(Trim(toStr(_globalResourcesDir, False))) <> LCase(Trim(toStr(value, False))) Then
                _globalResourcesDir = value
            End If
        End Set
    End Property
    Private _globalResourcesDir As String

    ''' <summary>
    ''' Holds custom localized strings keyed by customLocalizeGetKey; the first customLocalizeSet
    ''' call creates it, so customLocalizeGet throws on a Nothing table before any value has been
    ''' set.
    ''' </summary>
    Public customLocalizedStrings As Hashtable
    Public customLocalizedLCIDs As New List(Of Integer)
    ''' <summary>
    ''' Stores or overwrites resourceValue under a key built from resourceFile, resourceName and the
    ''' thread's current LCID, so the value is visible only to lookups made under the same culture.
    ''' </summary>
    Public Sub customLocalizeSet(ByVal resourceFile As String, ByVal resourceName As String, ByVal resourceValue As String)
        If IsNothing(customLocalizedStrings) Then
            customLocalizedStrings = New Hashtable
        End If

        Dim key As String = customLocalizeGetKey(resourceFile, resourceName)

        If customLocalizedStrings.ContainsKey(key) Then
            customLocalizedStrings.Item(key) = resourceValue
        Else
            customLocalizedStrings.Add(key, resourceValue)
        End If
    End Sub

    ''' <summary>
    ''' The key is file name, current LCID and resource name run together, lowercased and trimmed at
    ''' the ends. Example: "Errors" and "Title" under LCID n give "errors" &amp; n &amp; "title".
    ''' </summary>
    Public Function customLocalizeGetKey(ByVal resourceFile As String, ByVal resourceName As String) As String
        Return Trim(LCase(toStr(resourceFile, False) & System.Threading.Thread.CurrentThread.CurrentCulture.LCID.ToString & toStr(resourceName, False)))
    End Function

    ''' <summary>
    ''' Reads the value for the current culture; a missing key gives "" through toStr.
    ''' </summary>
    Public Function customLocalizeGet(ByVal resourceFile As String, ByVal resourceName As String) As String
        Dim key As String = customLocalizeGetKey(resourceFile, resourceName)
        Return toStr(customLocalizedStrings.Item(key), False)
    End Function

End Module
