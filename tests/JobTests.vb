' One test for each job of ../shared/jobs.md, then the rules and error paths they rest on.
Public Class JobTests

    Private Const Sample As String = "{ ""s"": ""q\""b\\s\/\nt\tr\ru\u0041x\b\fy" & ChrW(1) & """, ""n"": -1.5e2, ""t"": true," &
        " ""f"": false, ""z"": null, ""a"": [1, ""x"", []], ""o"": {""k"": {}} } left unread"

    <Fact>
    Sub Job1_ParsesAnObjectThroughEachEntryPoint()
        ' Four parse routes, from a string, from a TextReader, and through JSONObject.Parse, must
        ' each yield an equal dictionary, so one loop checks all of them.
        Dim forms As New List(Of Dictionary(Of String, JSONValue)) From {
            JSON.DecodeFromStr(Sample),
            New JSONStreamer().ReadJSONData(Sample),
            New JSONStreamer().ReadJSONData(New IO.StringReader(Sample)),
            JSONObject.Parse(Sample).Value}
        For Each d In forms
            Assert.Equal("q""b\s/" & vbLf & "t" & vbTab & "r" & vbCr & "uAxy", d("s").GetKnownString())
            ' -1.5e2 is -1.5 × 100, so the exponent must be applied to give -150.
            Assert.Equal(-150.0, d("n").GetKnownDouble())
            Assert.True(d("t").GetKnownBoolean())
            Assert.False(d("f").GetKnownBoolean())
            Assert.True(d("z").IsNull())
            Dim a = d("a").GetKnownArrayAsList()
            Assert.Equal(1.0, a(0).GetKnownDouble())
            Assert.Equal("x", a(1).GetKnownString())
            ' The third array item is the nested empty array, which must read back as an empty
            ' list rather than null.
            Assert.Empty(a(2).GetKnownArrayAsList())
            Assert.Empty(d("o").GetKnownObjectAsDictionary()("k").GetKnownObjectAsDictionary())
        Next
        ' With a comma as the decimal separator, a culture-following parse would not give 12.5.
        InGermanCulture(Sub() Assert.Equal(12.5, JSON.DecodeFromStr("{""n"":12.5}")("n").GetKnownDouble()))
    End Sub

    ' Numbers must not follow the current culture, whose decimal separator here is a comma.
    Private Shared Sub InGermanCulture(check As Action)
        ' The culture is saved first so that Finally can restore it even when check throws.
        ' Otherwise later tests on this thread would still run under de-DE.
        Dim culture = Globalization.CultureInfo.CurrentCulture
        Try
            Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
            check()
        Finally
            Globalization.CultureInfo.CurrentCulture = culture
        End Try
    End Sub

    ''' <summary>
    ''' The rows are trailing commas, unclosed containers, a top-level array, empty text, a
    ''' duplicate key, an unknown escape, misspelled literals and an unterminated string. ThrowsAny
    ''' accepts any exception type.
    ''' </summary>
    <Theory>
    <InlineData("{""a"":1,}")>
    <InlineData("{""a"":[1,]}")>
    <InlineData("{""a"":1")>
    <InlineData("{""a"":[1")>
    <InlineData("[1]")>
    <InlineData("")>
    <InlineData("{""a"":1,""a"":2}")>
    <InlineData("{""a"":""\q""}")>
    <InlineData("{""a"":tru}")>
    <InlineData("{""a"":nul}")>
    <InlineData("{""a"":flase}")>
    <InlineData("{""a"":""open}")>
    Sub Job2_RefusesMalformedText(text As String)
        Assert.ThrowsAny(Of Exception)(Function() JSON.DecodeFromStr(text))
    End Sub

    <Fact>
    Sub Job2_MissingCommaNamesTheClosingBracket()
        ' The message names the closer of the enclosing container: ] inside the array and } inside
        ' the object.
        Assert.Equal("Expected , or ]", Assert.ThrowsAny(Of Exception)(Function() JSON.DecodeFromStr("{""a"":[1 2]}")).Message)
        Assert.Equal("Expected , or }", Assert.ThrowsAny(Of Exception)(Function() JSON.DecodeFromStr("{""a"":1 ""b"":2}")).Message)
    End Sub

    <Fact>
    Sub Job3_WritesIndentedTextThatParsesBack()
        Dim d As New Dictionary(Of String, JSONValue) From {
            {"n", New JSONValue(2.5)},
            {"o", New JSONValue(New Dictionary(Of String, JSONValue) From {{"a", New JSONValue(New List(Of JSONValue) From {New JSONValue(True), New JSONValue()})}})},
            {"e", New JSONValue(New Dictionary(Of String, JSONValue))}}
        ' The layout pinned here is CRLF line breaks, one tab per nesting depth, no space after
        ' the colon, a comma at line end, and an empty object written as {} on one line.
        Dim expected = "{" & vbCrLf & vbTab & """n"":2.5," & vbCrLf & vbTab & """o"":{" & vbCrLf & vbTab & vbTab & """a"":[" &
            vbCrLf & vbTab & vbTab & vbTab & "true," & vbCrLf & vbTab & vbTab & vbTab & "null" & vbCrLf & vbTab & vbTab & "]" &
            vbCrLf & vbTab & "}," & vbCrLf & vbTab & """e"":{}" & vbCrLf & "}"
        Dim text = JSON.EncodeToStr(d)
        Assert.Equal(expected, text)
        ' The streamer and JSONObject.ToString must produce exactly the same text as EncodeToStr.
        Assert.Equal(text, New JSONStreamer().WriteJSONData(New JSONObject(d)))
        Assert.Equal(text, JSONObject.Parse(text).ToString())
        ' Sample itself is not expected back, since its spacing and trailing text are lost.
        ' Instead, encoding its decoded form must be a fixed point of decode then encode.
        Dim sampleText = JSON.EncodeToStr(JSON.DecodeFromStr(Sample))
        Assert.Equal(sampleText, JSON.EncodeToStr(JSON.DecodeFromStr(sampleText)))
        Assert.Equal("{}", JSON.EncodeToStr(New Dictionary(Of String, JSONValue)))
        ' NaN has no JSON form, so encoding it must fail.
        Assert.ThrowsAny(Of Exception)(Function() JSON.EncodeToStr(New Dictionary(Of String, JSONValue) From {{"n", New JSONValue(Double.NaN)}}))
        ' Writing must also ignore culture, keeping 2.5 rather than 2,5.
        InGermanCulture(Sub() Assert.Equal(expected, JSON.EncodeToStr(d)))
    End Sub

    <Fact>
    Sub Job4_GetValueOfFindsByPathAndKind()
        Dim d = JSON.DecodeFromStr("{""a"": {""b"": 42}, ""s"": ""x"", ""list"": [1]}")
        ' Each slash-separated segment selects a key one object deeper, so "a/b" reaches 42.
        Dim found = JSON.GetValueOf("a/b", d, JSONValue.JSONValueType.Number)
        Assert.True(found.Found)
        Assert.Equal(42.0, found.Rval.GetKnownDouble())
        Assert.True(JSON.GetValueOf("s", d, JSONValue.JSONValueType.String).Found)
        ' The misses are a missing leaf, a missing head, paths continuing through a string or an
        ' array, and a wrong kind at an existing path. In each case Rval stays Nothing.
        For Each miss In {JSON.GetValueOf("a/c", d, JSONValue.JSONValueType.Number),
                          JSON.GetValueOf("x/b", d, JSONValue.JSONValueType.Number),
                          JSON.GetValueOf("s/v/w", d, JSONValue.JSONValueType.String),
                          JSON.GetValueOf("s/v", d, JSONValue.JSONValueType.String),
                          JSON.GetValueOf("list/x", d, JSONValue.JSONValueType.Number),
                          JSON.GetValueOf("a/b", d, JSONValue.JSONValueType.String)}
            Assert.False(miss.Found)
            Assert.Null(miss.Rval)
        Next
    End Sub

    <Fact>
    Sub Job5_ReadsKnownKeysOfAnObject()
        Dim o = JSONObject.Parse("{""s"": ""x"", ""b"": true, ""d"": 3, ""z"": null}")
        Assert.Equal("x", o.GetKnownString("s"))
        Assert.True(o.GetKnownBoolean("b"))
        Assert.Equal(3.0, o.GetKnownDouble("d"))
        ' A null value read as a string gives an empty string rather than an exception.
        Assert.Equal("", o.GetKnownString("z"))
        ' All three getters report an unknown key with the same message.
        For Each read As Action In {Sub() o.GetKnownString("k"), Sub() o.GetKnownBoolean("k"), Sub() o.GetKnownDouble("k")}
            Assert.Equal("k is an unknown key in this object", Assert.ThrowsAny(Of Exception)(read).Message)
        Next
        Assert.ThrowsAny(Of Exception)(Function() o.GetKnownBoolean("s"))
    End Sub

    <Fact>
    Sub Job6_BuildsValuesAndReadsThemBack()
        ' A Nothing string and the default Date both read back as "". Any other Date reads back as
        ' Date.ToString() under the current culture.
        Assert.Equal("", New JSONValue(CType(Nothing, String)).GetKnownString())
        Assert.Equal("", New JSONValue(New Date()).GetKnownString())
        Assert.Equal(New Date(2020, 1, 2).ToString(), New JSONValue(New Date(2020, 1, 2)).GetKnownString())
        Assert.Equal(False, New JSONValue(False).getValueAsObject())
        Assert.Equal(True, New JSONValue(True).getValueAsObject())
        ' Null is exposed as DBNull.Value, not Nothing.
        Assert.Equal(DBNull.Value, New JSONValue().getValueAsObject())
        Assert.Equal("", New JSONValue().GetKnownString())
        Assert.False(New JSONValue("").IsNull())
        Dim list As New List(Of JSONValue) From {New JSONValue(1.0)}
        ' Assert.Same shows the list is wrapped by reference, so later changes to it are visible
        ' through the value.
        Assert.Same(list, New JSONValue(list).GetKnownArrayAsList())
        Dim dict As New Dictionary(Of String, JSONValue)
        Assert.Same(dict, New JSONValue(dict).getValueAsObject())
        ' Nothing containers are refused when the value is constructed, not when it is read.
        Assert.ThrowsAny(Of Exception)(Function() New JSONValue(CType(Nothing, List(Of JSONValue))))
        Assert.ThrowsAny(Of Exception)(Function() New JSONValue(CType(Nothing, Dictionary(Of String, JSONValue))))
        Assert.ThrowsAny(Of Exception)(Function() New JSONValue("x").GetKnownDouble())
        Assert.ThrowsAny(Of Exception)(Function() New JSONValue(1.0).GetKnownString())
        Assert.ThrowsAny(Of Exception)(Function() New JSONValue(1.0).GetKnownBoolean())
        Assert.ThrowsAny(Of Exception)(Function() New JSONValue(1.0).GetKnownArrayAsList())
        Assert.ThrowsAny(Of Exception)(Function() New JSONValue(list).GetKnownObjectAsDictionary())
    End Sub

    <Fact>
    Sub Job7_EncodesStringLiterals()
        ' The expected literal writes a vertical tab as \n and drops both the backspace and
        ' ChrW(1).
        Assert.Equal("""a\""\\\/\t\n\n\r\fb""", JSONStreamer.EncodeString("a""\/" & vbTab & vbLf & vbVerticalTab & vbCr & vbFormFeed & vbBack & ChrW(1) & "b"))
        ' A slash counts as a control character here.
        Assert.True(JSONStreamer.isControlChar("/"c))
        Assert.True(JSONStreamer.isControlChar(ChrW(1)))
        Assert.False(JSONStreamer.isControlChar("a"c))
        ' xEncodeString escapes the quote, backslash and slash. It puts a backslash before the raw
        ' tab and leaves the line feed unescaped.
        Assert.Equal("""a\""\\\/\" & vbTab & vbLf & """", JSONStreamer.xEncodeString("a""\/" & vbTab & vbLf))
    End Sub

End Class
