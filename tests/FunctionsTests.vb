Imports SKYPECHATREMOVE.functions
Imports Xunit

''' <summary>
''' Pins each functions helper to concrete inputs and outputs. The helpers range from XML text for
''' DataSets, compression and bit flags through filters, conversions, text shaping, collections and
''' reflection-based copying to custom error texts and culture-bound strings.
''' </summary>
Public Class FunctionsTests
    <Fact>
    Public Sub DataSetsAndTablesGoToXmlTextAndBack()
        Dim ds As New DataSet("people")
        Dim table As DataTable = ds.Tables.Add("person")
        table.Columns.Add("id", GetType(Integer))
        table.Columns.Add("born", GetType(DateTime))
        table.Rows.Add(7, New DateTime(1815, 12, 10))

        ' The text keeps column types, so id comes back as Integer and born as a DateTime.
        Dim text As String = getDatasetString(ds)
        Assert.StartsWith("<?xml version=""1.0"" encoding=""UTF-8""?>", text)
        Dim back As DataSet = getDatasetString(text)
        Assert.Equal(GetType(Integer), back.Tables("person").Columns("id").DataType)
        Assert.Equal(New DateTime(1815, 12, 10), back.Tables("person").Rows(0)("born"))

        Dim tableBack As DataTable = getDatatableString(getDatatableString(table))
        Assert.Equal("person", tableBack.TableName)
        Assert.Equal(7, tableBack.Rows(0)("id"))
    End Sub

    <Fact>
    Public Sub BytesAreCompressedAndDecompressed()
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(repeat(100, "compress me "))
        Dim gzip As Byte() = compress(bytes)
        ' Gzip output starts with the bytes 1F 8B, which also sets it apart from the deflate
        ' output below.
        Assert.Equal({&H1F, &H8B}, gzip.Take(2).Select(Function(b) CInt(b)))
        Assert.True(gzip.Length < bytes.Length)
        Assert.Equal(bytes, decompress(gzip))

        Dim deflate As Byte() = compress(bytes, compressionType.deflate)
        Assert.NotEqual(gzip.Take(2), deflate.Take(2))
        Assert.Equal(bytes, decompress(deflate, compressionType.deflate))
    End Sub

    <Fact>
    Public Sub RightBitsAreSetAndRead()
        ' Positions are bit indexes counted from 0: 13 is 1101, so setting index 1 gives 15,
        ' clearing index 2 gives 9, and an index already in the asked state leaves 13. getRight
        ' returns the index when its bit is set, 3 for 8, and 0 otherwise.
        Assert.Equal(15, setRight(13, 1, True))
        Assert.Equal(9, setRight(13, 2, False))
        Assert.Equal(13, setRight(13, 1, False))
        Assert.Equal(13, setRight(13, 3, True))
        Assert.Equal(3, getRight(8, 3))
        Assert.Equal(0, getRight(8, 2))
    End Sub

    <Fact>
    Public Sub FiltersMatchValues()
        ' On text a bare filter is a case-insensitive substring test and != is its negation, so
        ' !=ell fails on Hello, yet <>hello succeeds on Hello. An empty != needs a non-empty
        ' value, and numbers and dates compare by value.
        Assert.True(compareObjectMatch("x", "!="))
        Assert.False(compareObjectMatch("", "!="))
        Assert.True(compareObjectMatch(Nothing, "="))
        Assert.True(compareObjectMatch(DBNull.Value, ""))
        Assert.False(compareObjectMatch(DBNull.Value, "a"))
        Assert.True(compareObjectMatch("Hello World", "world"))
        Assert.True(compareObjectMatch("Hello", "!=xyz"))
        Assert.False(compareObjectMatch("Hello", "!=ell"))
        Assert.True(compareObjectMatch("Hello", "<>hello"))
        Assert.True(compareObjectMatch(5, ">3"))
        Assert.False(compareObjectMatch(5, "<3"))
        Assert.True(compareObjectMatch(5, ">=5"))
        Assert.True(compareObjectMatch(5, "<=5"))
        Assert.True(compareObjectMatch(5, "=5"))
        Assert.True(compareObjectMatch(5, "<>4"))
        Assert.True(compareObjectMatch(5, "5"))
        Assert.True(compareObjectMatch(New DateTime(2020, 1, 2), ">2020-01-01"))
    End Sub

    <Fact>
    Public Sub ValuesAreConverted()
        ' Unparsable input gives 0, False or Date.MinValue rather than an exception, and 70000
        ' gives 0 as Int16. toDate accepts the sortable form ending in Z but not a slash date.
        Assert.Equal(5, toType("5", GetType(Integer)))
        Assert.Equal(New Guid("0f8fad5b-d9cb-469f-a165-70867728950e"), toType("0f8fad5b-d9cb-469f-a165-70867728950e", GetType(Guid)))
        Assert.Null(toType(Nothing, GetType(Integer)))
        Assert.Equal("", toStr(DBNull.Value))
        Assert.Equal("12", toStr(12, True))
        Assert.Equal(2, toInt(2.5))
        Assert.Equal(0, toInt("x"))
        Assert.Equal(CShort(0), toInt16(70000))
        Assert.Equal(5000000000L, toLng("5000000000"))
        Assert.Equal(0.0, toDbl(Nothing))
        Assert.Equal(New DateTime(2020, 1, 2, 3, 4, 5), toDate("2020-01-02 03:04:05Z"))
        Assert.Equal(Date.MinValue, toDate("02/01/2020"))
        Assert.True(toBool("TRUE"))
        Assert.False(toBool("maybe"))
        Assert.Equal(1.5D, defaultNumber(" 1.5 ", 9D))
        Assert.Equal(9D, defaultNumber("x", 9D))
        Assert.Equal(9D, defaultNumber(Nothing, 9D))
    End Sub

    <Fact>
    Public Sub EmptinessAndSwitchesAreTold()
        Assert.True(isEmpty(Nothing))
        Assert.True(isEmpty(DBNull.Value))
        Assert.False(isEmpty(0))
        Dim target As Object = ""
        ' setEmpty writes only while the ByRef target is empty, so "second" is ignored.
        setEmpty(target, "first")
        setEmpty(target, "second")
        Assert.Equal("first", target)

        ' An empty value counts as both on and off, and "maybe" counts as off.
        Assert.True(IsON(""))
        Assert.True(IsON("10"))
        Assert.False(IsON("no"))
        Assert.False(IsON(False))
        Assert.True(IsOFF(""))
        Assert.False(IsOFF("yes"))
        Assert.True(IsOFF("maybe"))
        Assert.False(IsOFF(True))

        Assert.Equal("Property name is not set!", Assert.Throws(Of Exception)(Sub() checkPropertyObject(Nothing, "name")).Message)
        checkPropertyObject(1)
    End Sub

    <Fact>
    Public Sub TextIsShaped()
        Assert.Equal({"Hi", "you", ""}, getWords("Hi, you!"))
        Assert.Equal("Hello", UCase1st("hello"))
        Assert.Equal("", UCase1st(""))
        Assert.Equal("ab", cleanCRLF(" a" & vbCrLf & "b" & vbLf))
        Assert.Equal("a b", removeRepetitionText("a   b"))
        Assert.Equal("ab", removeRepetitionText("a  b"))
        ' Short text is padded on the left with the given character, or on the right with _ when
        ' the fifth argument is True. Longer text keeps its last characters, keeps its first with
        ' that argument, and stays whole when the fourth argument is True.
        Assert.Equal("007", fixLength("7", 3, "0"))
        Assert.Equal("7__", fixLength("7", 3, , , True))
        Assert.Equal("345", fixLength("12345", 3))
        Assert.Equal("123", fixLength("12345", 3, , , True))
        Assert.Equal("12345", fixLength("12345", 3, , True))
        ' continueStr keeps 13 characters and appends ..., and with True it cuts back to the last
        ' whole word instead.
        Assert.Equal("hello world...", continueStr("hello world again", 13, , True))
        Assert.Equal("hello world a...", continueStr("hello world again", 13))
        Assert.Equal("short", continueStr("short"))
        Assert.Equal("ababab", repeat(3, "ab"))
        Assert.Equal(20, repeat(10, "ab").Length)
        Assert.Equal("", repeat(0, "ab"))
        Assert.Equal(vbLf, lf())
        Assert.Equal(vbLf & vbLf, lf(2))
        Assert.Matches("^[a-z ]{12,}$", randWords(12))
        ' /a/b/c loses its first directory and gains a trailing /, but \abc has only one part and
        ' keeps it.
        Assert.Equal("b/c/", omitFirstDir("/a/b/c"))
        Assert.Equal("abc\", omitFirstDir("\abc"))
        ' validSqlName drops the leading digit and anything other than letters, digits and _;
        ' validName also keeps the characters passed to it, here the dot.
        Assert.Equal("a_1", validSqlName("1a_-1"))
        Assert.Equal("a.b", validName("-a.b!", "."))
        Assert.Equal("O''Brien", sqlServerSecureString("O'Brien"))
        Assert.Equal("O'Brien", sqlServerSecureString("O''Brien", True))
    End Sub

    <Fact>
    Public Sub CollectionsAreJoinedAndCopied()
        Assert.Equal("a, 1", joinArraylist(New ArrayList From {"a", 1}, ", "))
        Assert.Equal("k", joinKeys(New Hashtable From {{"k", 1}}, ";"))
        Assert.Equal(New Object() {"a", 1}, arrayToArrayList(New Object() {"a", 1}).ToArray())
        Assert.Equal({"a", "1"}, arrayListToArray(New ArrayList From {"a", "1"}))
        ' Each element or key is converted to the given type, so "1" becomes a Long.
        Assert.Equal(New Long() {1, 2}, arrayListToArray(New ArrayList From {"1", 2}, GetType(Long)))
        Assert.Equal(New Integer() {4}, hashTableKeysToArray(New Hashtable From {{"4", "x"}}, GetType(Integer)))

        Dim table As New Hashtable From {{1, "Ada"}, {2, "ada"}, {3, DBNull.Value}}
        ' Values match exactly unless the third argument is True, which ignores case and lets
        ' Nothing find DBNull. Keys come back in no set order, so the result is sorted before
        ' comparing.
        Assert.Equal(New Object() {1}, findHashtableKey(table, "Ada").ToArray())
        Assert.Equal(New Object() {1, 2}, findHashtableKey(table, "ADA", True).ToArray().OrderBy(Function(k) k))
        Assert.Equal(New Object() {3}, findHashtableKey(table, Nothing, True).ToArray())

        Dim list As New ArrayList From {1, 2, 3, 4, 5}
        shuffleArrayList(list)
        Assert.Equal({1, 2, 3, 4, 5}, list.Cast(Of Integer).OrderBy(Function(n) n))
        Assert.Equal(New Object() {1, 2}, copyArrayToArrayList(New Integer() {1, 2}).ToArray())
    End Sub

    Public Class Person
        Public name As String
        Public nick As String
        Public Property age As Integer
        Public Property years As Integer
    End Class

    <Fact>
    Public Sub ObjectMembersAreSetAndCopied()
        Dim ada As New Person
        ' isProperty is True for a property but not for a field such as name, and False for
        ' Nothing, while setProperty writes both kinds.
        Assert.True(isProperty(ada, "age"))
        Assert.False(isProperty(ada, "name"))
        Assert.False(isProperty(Nothing, "age"))
        setProperty(ada, "age", 36)
        setProperty(ada, "name", "Ada")
        Assert.Equal(36, ada.age)
        Assert.Equal("Ada", ada.name)

        Dim copy As New Person
        copyObjectData(ada, copy)
        Assert.Equal({"Ada", "36"}, {copy.name, copy.age.ToString})

        copy = New Person
        ' Age skips age, so names in skipFromNamedList match without regard to case.
        copyObjectData(ada, copy, skipFromNamedList:="Age")
        Assert.Equal({"Ada", "0"}, {copy.name, copy.age.ToString})

        copy = New Person
        ' Only age is copied, and the rule age,years writes its value into years instead, leaving
        ' age at 0.
        copyObjectData(ada, copy, limitToNamedList:="age", copyNamedRuleList:="age,years")
        Assert.Equal({Nothing, "0", "36"}, {copy.name, copy.age.ToString, copy.years.ToString})

        copy = New Person
        ' With copyObjectProperties False the property age is not copied, and the rule name,nick
        ' sends name into nick instead of name.
        copyObjectData(ada, copy, skipFromNamedList:="nick", copyNamedRuleList:="name,nick", copyObjectProperties:=False)
        Assert.Equal({Nothing, "Ada", "0"}, {copy.name, copy.nick, copy.age.ToString})
    End Sub

    <Fact>
    Public Sub XmlAndTypesAreChecked()
        Assert.True(isValidXML("<a><b/></a>"))
        Assert.True(isValidXML(""))
        Assert.False(isValidXML("<a>"))
        Assert.True(isType("x", GetType(String)))
        Assert.False(isType(Nothing, GetType(String)))
        ' The value's type decides, so the string "1" and True are not numbers.
        Assert.True(isNumberType(1.5F))
        Assert.False(isNumberType("1"))
        Assert.False(isNumberType(True))
    End Sub

    <Fact>
    Public Sub CustomErrorsReplaceTheText()
        ' Entries are split on ; and line breaks, each at its first =, so a text may contain =,
        ' and the entry with the empty key matches nothing here. A key found in the message
        ' selects its text; otherwise the message comes back unchanged.
        Dim list As String = "timeout=Server busy;denied=No access=try later" & vbCrLf & "=ignored"
        Dim cache As New Hashtable
        Assert.Equal("No access=try later", customErrorsReplaceText("access denied", list, cache))
        Assert.Equal("Server busy", customErrorsReplaceText("a timeout", list))
        Assert.Equal("other", customErrorsReplaceText("other", list))
        Assert.Equal("other", customErrorsReplaceText("other", ""))
        ' The one cached call left one entry, and the repeat call with that cache answers from it
        ' and ignores the changed list.
        Assert.Equal(1, cache.Count)
        Assert.Equal("No access=try later", customErrorsReplaceText("access denied", "denied=changed list", cache))
    End Sub

    <Fact>
    Public Sub CustomLocalizedStringsBelongToTheirCulture()
        Dim before As Integer = changeThreadCulture(1033)
        Try
            customLocalizeSet("Main", "Title", "Hello")
            customLocalizeSet("Main", "Title", "Hi")
            ' The key joins the lowercased page, the current LCID and the lowercased name. Lookups
            ' therefore ignore case, a second set overwrites the first, and another culture finds
            ' nothing.
            Assert.Equal("main1033title", customLocalizeGetKey("Main", "Title"))
            Assert.Equal("Hi", customLocalizeGet("main", "title"))
            Assert.Equal("", customLocalizeGet("Main", "Other"))
            changeThreadCulture(1031)
            Assert.Equal("", customLocalizeGet("Main", "Title"))
        Finally
            changeThreadCulture(before)
        End Try

        Assert.Equal("App_GlobalResources", globalResourcesDir)
        globalResourcesDir = "Resources"
        Assert.Equal("Resources", globalResourcesDir)
        globalResourcesDir = ""
        Assert.Equal("App_GlobalResources", globalResourcesDir)
    End Sub
End Class
