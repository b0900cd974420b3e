' Reads and writes JSON text as dictionaries of JSONValue. JSONStreamer parses by recursive
' descent over a StringReader: ReadJSONValue peeks at the first non-white character and hands off
' to the string, object, array, number or literal reader, and the top level must be an object.
' Writing runs the other way. JSONObject.WriteJSON writes each key and hands each value to its own
' WriteJSON, and one shared Indenter tracks the nesting depth so every new line gets one tab per
' level. The JSON helpers wrap both directions and follow slash-separated paths through nested
' objects, returning a JSONRval instead of throwing when a lookup fails.
Imports System.IO

Public Class JSON

    ''' <summary>
    ''' Splits the path on "/" and steps through one object level per segment. For example, "a/b" on
    ''' {"a":{"b":true}} with the Boolean type returns Found = True. An empty path splits into a
    ''' single "" segment, so it looks up the key "".
    ''' </summary>
    Public Shared Function GetValueOf(ByVal pPath As String, ByVal pDict As Dictionary(Of String, JSONValue), ByVal pJsonType As JSONValue.JSONValueType) As JSONRval
        Dim currVal As JSONValue
        Dim jsonNodes As String() = pPath.Split(New Char(0) {"/"c})
        currVal = New JSONValue(pDict)

        For i As Integer = 0 To jsonNodes.Length - 1
            ' OrElse short-circuits, so GetKnownObjectAsDictionary is only called once the current
            ' value is known to be an object. A scalar in the middle of the path ends the walk as
            ' not found.
            If currVal.ValueType <> JSONValue.JSONValueType.Object OrElse Not currVal.GetKnownObjectAsDictionary().ContainsKey(jsonNodes(i)) Then
                Return New JSONRval(Nothing, False)
            End If
            currVal = currVal.GetKnownObjectAsDictionary()(jsonNodes(i))
        Next

        ' The type is checked only on the final node. A key that exists with the wrong type
        ' reports the same not-found result as a missing key.
        If currVal.ValueType <> pJsonType Then
            Return New JSONRval(Nothing, False)
        End If

        Return New JSONRval(currVal, True)
    End Function

    ''' <summary>
    ''' Throws unless the text's top-level value is an object, because ReadJSONData starts with
    ''' ReadJSONObject.
    ''' </summary>
    Public Shared Function DecodeFromStr(ByVal str As String) As Dictionary(Of String, JSONValue)
        Dim jstreamer As New JSONStreamer
        Return jstreamer.ReadJSONData(str)
    End Function

    Public Shared Function EncodeToStr(ByVal obj As Dictionary(Of String, JSONValue)) As String
        Dim jstreamer As New JSONStreamer
        Return jstreamer.WriteJSONData(New JSONObject(obj))
    End Function

End Class

''' <summary>
''' Result pair for GetValueOf. Rval is Nothing whenever Found is False.
''' </summary>
Public Class JSONRval
    Public ReadOnly Rval As JSONValue
    Public ReadOnly Found As Boolean
    Public Sub New(ByVal pRval As JSONValue, ByVal pFound As Boolean)
        Rval = pRval
        Found = pFound
    End Sub
End Class

''' <summary>
''' Mutable depth counter passed through a whole write. Inc and Dec return Me, so a call can be
''' chained straight into CrAndTabs, and each Inc must be matched by a Dec.
''' </summary>
Public Class Indenter
    Public Level As Integer

    Public Sub New()
        Level = 0
    End Sub

    Public Function Inc() As Indenter
        Level += 1
        Return Me
    End Function

    Public Function Dec() As Indenter
        Level -= 1
        Return Me
    End Function

    ''' <summary>
    ''' Level 2 gives CR LF followed by two tabs. A level of zero or below gives just CR LF, because
    ''' the loop does not run.
    ''' </summary>
    Public Function CrAndTabs() As String
        Dim myStr As String = vbCrLf
        For i As Integer = 0 To Level - 1
            myStr &= vbTab
        Next
        Return myStr
    End Function
End Class

''' <summary>
''' The constructor rejects Nothing, so Value is never Nothing in the getters or in WriteJSON.
''' </summary>
Public Class JSONObject
    Public ReadOnly Value As Dictionary(Of String, JSONValue)
    Public Sub New(ByVal pValue As Dictionary(Of String, JSONValue))
        If pValue Is Nothing Then
            Throw New Exception("pValue cannot be nothing.")
        End If
        Value = pValue
    End Sub

    ''' <summary>
    ''' Throws on a missing key. What happens when the value has another type is left to
    ''' JSONValue.GetKnownString.
    ''' </summary>
    Public Function GetKnownString(ByVal key As String) As String
        If Not Value.ContainsKey(key) Then
            Throw New Exception(key & " is an unknown key in this object")
        End If
        Return Value(key).GetKnownString
    End Function

    Public Function GetKnownBoolean(ByVal key As String) As Boolean
        If Not Value.ContainsKey(key) Then
            Throw New Exception(key & " is an unknown key in this object")
        End If
        Return Value(key).GetKnownBoolean
    End Function

    Public Function GetKnownDouble(ByVal key As String) As Double
        If Not Value.ContainsKey(key) Then
            Throw New Exception(key & " is an unknown key in this object")
        End If
        Return Value(key).GetKnownDouble
    End Function


    ''' <summary>
    ''' Pretty-prints the object at the indenter's current depth. An empty object writes "{}" and
    ''' leaves the level alone. Otherwise the level goes up before the first key and back down
    ''' before the closing brace, so the caller gets the level back as it was. For example, {"a":1}
    ''' at level 0 writes "{", CRLF, a tab, "a": and the value, then CRLF and "}".
    ''' </summary>
    Public Sub WriteJSON(ByVal pStreamWriter As StreamWriter, ByVal ind As Indenter)
        If Value.Count = 0 Then
            pStreamWriter.Write("{}")
            Return
        End If
        pStreamWriter.Write("{")
        pStreamWriter.Write(ind.Inc.CrAndTabs)

        Dim isFirstProp As Boolean = True

        ' Holds a lock on the dictionary while enumerating it. This only excludes other code that
        ' locks the same dictionary object.
        SyncLock Value
            For Each key As String In Value.Keys
                ' The comma and the newline go before every key except the first, so no comma
                ' trails the last property.
                If Not isFirstProp Then
                    pStreamWriter.Write(",")
                    pStreamWriter.Write(ind.CrAndTabs)
                Else
                    isFirstProp = False
                End If
                pStreamWriter.Write(JSONStreamer.EncodeString(key))
                pStreamWriter.Write(":")
                ' The nested value gets the same Indenter, which is how nested objects end up one
                ' tab deeper.
                Value(key).WriteJSON(pStreamWriter, ind)
            Next
        End SyncLock

        pStreamWriter.Write(ind.Dec.CrAndTabs)
        pStreamWriter.Write("}")


    End Sub

    Public Overrides Function ToString() As String
        Dim JSONstreamer As New JSONStreamer()
        Return JSONstreamer.WriteJSONData(Me)
    End Function

    ''' <summary>
    ''' Throws if s does not start with an object. Any text after the object's closing brace is not
    ''' read.
    ''' </summary>
    Public Shared Function Parse(ByVal s As string) As JSONObject
        Dim JSONstreamer As New JSONStreamer()
        Return New JSONObject(JSONstreamer.ReadJSONData(s))
    End Function
End Class

Public Class JSONStreamer

    Private Shared ReadOnly Backslash As Char = "\".ToCharArray()(0)
    Private Shared ReadOnly Quote As Char = """".ToCharArray()(0)
    Private Shared ReadOnly Forwardslash As Char = "/".ToCharArray()(0)
    Private Shared ReadOnly Backspace As Char = Microsoft.VisualBasic.ControlChars.Back
    Private Shared ReadOnly Formfeed As Char = Microsoft.VisualBasic.ControlChars.FormFeed
    Private Shared ReadOnly Linefeed As Char = Microsoft.VisualBasic.ControlChars.Lf
    Private Shared ReadOnly VerticalTab As Char = Microsoft.VisualBasic.ControlChars.VerticalTab
    Private Shared ReadOnly CarriageReturn As Char = Microsoft.VisualBasic.ControlChars.Cr
    Private Shared ReadOnly Tab As Char = Microsoft.VisualBasic.ControlChars.Tab
    Private Shared ReadOnly OpenCBracket As Char = "{".ToCharArray()(0)
    Private Shared ReadOnly CloseCBracket As Char = "}".ToCharArray()(0)
    Private Shared ReadOnly OpenSqBracket As Char = "[".ToCharArray()(0)
    Private Shared ReadOnly CloseSqBracket As Char = "]".ToCharArray()(0)
    Private Shared ReadOnly Colon As Char = ":".ToCharArray()(0)
    Private Shared ReadOnly Comma As Char = ",".ToCharArray()(0)
    Private Shared ReadOnly cFalse As Char() = "false".ToCharArray()
    Private Shared ReadOnly cTrue As Char() = "true".ToCharArray()
    Private Shared ReadOnly cNull As Char() = "null".ToCharArray()
    Private Shared ReadOnly cPeriod As Char = ".".ToCharArray()(0)
    Private Shared ReadOnly cE As Char = "e".ToCharArray()(0)
    ''' <summary>
    ''' Characters escaped on output in addition to those Char.IsControl reports. Also used by
    ''' ReadJSONString to accept an escaped character.
    ''' </summary>
    Private Shared ReadOnly ControlChars As Char() = {Backslash, Quote, Forwardslash, Tab}
    ''' <summary>
    ''' ReadJSONValue uses this set to skip whitespace before a value. The period is in it, so a
    ''' number such as .5 is accepted as a value start.
    ''' </summary>
    Private Shared ReadOnly PossibleValueStartingChars As Char() = {Quote, OpenCBracket, OpenSqBracket,
                                                                        cTrue(0), cFalse(0), cNull(0),
                                                                      "-".ToCharArray()(0),
                                                                      "0".ToCharArray()(0),
                                                                      "1".ToCharArray()(0),
                                                                      "2".ToCharArray()(0),
                                                                      "3".ToCharArray()(0),
                                                                      "4".ToCharArray()(0),
                                                                      "5".ToCharArray()(0),
                                                                      "6".ToCharArray()(0),
                                                                      "7".ToCharArray()(0),
                                                                      "8".ToCharArray()(0),
                                                                      "9".ToCharArray()(0),
                                                                      cPeriod
                                                                       }
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Writes into a MemoryStream and then reads the text back. Flush is needed because
    ''' StreamWriter buffers its output, so without it the stream could still be empty or partial.
    ''' Rewinding to position 0 lets the StreamReader start from the first byte written.
    ''' </summary>
    Public Function WriteJSONData(ByVal pJSONObject As JSONObject) As String
        Dim memStream As New System.IO.MemoryStream
        Dim myWrtr As New System.IO.StreamWriter(memStream)
        Dim jstr As String
        Try
            pJSONObject.WriteJSON(myWrtr, New Indenter)
            myWrtr.Flush()
            memStream.Position = 0
            Dim sr As New System.IO.StreamReader(memStream)
            Try
                jstr = sr.ReadToEnd
            Catch ex As Exception
                memStream.Close()
                Throw ex
            End Try
        Catch ex As Exception
            Throw ex
        End Try
        Return jstr
    End Function

    ''' <summary>
    ''' Surrounds the text with quotes and passes every character that isControlChar flags to
    ''' addCtrlCharEncoding. For example, a"b becomes "a\"b".
    ''' </summary>
    Public Shared Function EncodeString(ByVal pString As String) As String
        Dim chrs As List(Of Char) = New List(Of Char)
        chrs.Add(Quote)
        Dim aChar As Char
        For Each aChar In pString.ToCharArray()
            If JSONStreamer.isControlChar(aChar) Then
                JSONStreamer.addCtrlCharEncoding(chrs, aChar)
            Else
                chrs.Add(aChar)
            End If
        Next
        chrs.Add(Quote)

        Return New String(chrs.ToArray())
    End Function

    ''' <summary>
    ''' Writes the two-character escape for each listed character. A vertical tab is written as \n.
    ''' Any other control character, such as backspace, matches no case and adds nothing, so it does
    ''' not appear in the output.
    ''' </summary>
    Private Shared Sub addCtrlCharEncoding(ByVal chars As List(Of Char), ByVal c As Char)
        Select Case c
            Case JSONStreamer.Tab
                chars.Add("\"c)
                chars.Add("t"c)
            Case JSONStreamer.Linefeed, JSONStreamer.VerticalTab
                chars.Add("\"c)
                chars.Add("n"c)
            Case JSONStreamer.Backslash
                chars.Add("\"c)
                chars.Add(JSONStreamer.Backslash)
            Case JSONStreamer.Quote
                chars.Add("\"c)
                chars.Add(JSONStreamer.Quote)
            Case JSONStreamer.Forwardslash
                chars.Add("\"c)
                chars.Add(JSONStreamer.Forwardslash)
            Case JSONStreamer.Formfeed
                chars.Add("\"c)
                chars.Add("f"c)
            Case JSONStreamer.CarriageReturn
                chars.Add("\"c)
                chars.Add("r"c)
        End Select
    End Sub

    ''' <summary>
    ''' True for the four characters in ControlChars and for anything Char.IsControl reports.
    ''' </summary>
    Public Shared Function isControlChar(ByVal myChar As Char) As Boolean
        Dim aChar As Char
        For Each aChar In JSONStreamer.ControlChars
            If myChar = aChar Then
                Return True
            End If
        Next
        Return Char.IsControl(myChar)
    End Function

    ''' <summary>
    ''' Only puts a backslash before members of ControlChars and keeps the character itself. A tab
    ''' therefore becomes a backslash followed by a literal tab, not \t.
    ''' </summary>
    Public Shared Function xEncodeString(ByVal pString As String) As String
        Dim chrs As List(Of Char) = New List(Of Char)
        chrs.Add(Quote)
        Dim aChar As Char
        Dim aCtrlChar As Char
        For Each aChar In pString.ToCharArray()
            For Each aCtrlChar In JSONStreamer.ControlChars
                If aChar = aCtrlChar Then
                    chrs.Add(JSONStreamer.Backslash)
                    Exit For
                End If
            Next
            chrs.Add(aChar)
        Next
        chrs.Add(Quote)

        Return New String(chrs.ToArray())
    End Function

    Public Function ReadJSONData(ByVal pJSONData As System.IO.StringReader) As Dictionary(Of String, JSONValue)
        Return ReadJSONObject(pJSONData).GetKnownObjectAsDictionary()
    End Function

    ''' <summary>
    ''' The Finally block closes the StringReader whether parsing succeeds or throws.
    ''' </summary>
    Public Function ReadJSONData(ByVal pJSONData As String) As Dictionary(Of String, JSONValue)
        Dim sr As New StringReader(pJSONData)
        Try
            ReadJSONData = ReadJSONData(sr)
        Catch ex As Exception
            Throw ex
        Finally
            sr.Close()
        End Try
    End Function

    ''' <summary>
    ''' Consumes the "[". An empty array returns at once; otherwise the method reads values
    ''' separated by commas until "]". For example, [1, 2] returns a list of two Doubles.
    ''' GoToNextNonWhiteSpaceChar throws at end of input, so Peek is never -1 when the Select runs.
    ''' </summary>
    Private Function ReadJSONArray(ByVal pStream As System.IO.StringReader) As JSONValue
        'assumes object begin with the current char in the stream.
        SkipWhiteSpaceTo(pStream, JSONStreamer.OpenSqBracket)
        pStream.Read()

        Dim myArray As List(Of JSONValue) = New List(Of JSONValue)

        GoToNextNonWhiteSpaceChar(pStream)

        If ChrW(pStream.Peek()) = JSONStreamer.CloseSqBracket Then
            pStream.Read()
            Return New JSONValue(myArray)
        End If

        Do While True
            Dim aValue As JSONValue = ReadJSONValue(pStream)

            myArray.Add(aValue)

            GoToNextNonWhiteSpaceChar(pStream)
            Select Case ChrW(pStream.Peek())
                Case JSONStreamer.CloseSqBracket
                    pStream.Read()
                    Return New JSONValue(myArray)
                Case JSONStreamer.Comma
                    pStream.Read()
                Case Else
                    Throw New Exception("Expected , or ]")
            End Select
        Loop
    End Function

    ''' <summary>
    ''' Any exception raised while reading or parsing is swallowed, and the result stays 0.0. Text
    ''' such as 1-2 is collected as one token, fails to parse and yields 0. Invariant culture makes
    ''' "." the decimal separator whatever the machine's locale.
    ''' </summary>
    Private Function ReadJSONNumber(ByVal pStream As System.IO.StringReader) As Double
        ReadJSONNumber = 0.0
        Dim digitString As String
        Try
            digitString = ReadToEndOfDigits(pStream)
            ReadJSONNumber = Double.Parse(digitString, Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Collects digits, ".", "e" or "E", "-" and "+". It stops at the first other character without
    ''' consuming it, so the caller sees the delimiter. Reaching the end of input while still inside
    ''' the digits throws.
    ''' </summary>
    Private Function ReadToEndOfDigits(ByVal pStream As System.IO.StringReader) As String
        Dim digits As List(Of Char) = New List(Of Char)
        Do While pStream.Peek >= 0
            Dim aChar As Char = ChrW(pStream.Peek())
            If Char.IsDigit(aChar) OrElse aChar = JSONStreamer.cPeriod OrElse Char.ToLower(aChar) = JSONStreamer.cE OrElse Char.ToLower(aChar) = "-"c OrElse Char.ToLower(aChar) = "+"c Then
                digits.Add(aChar)
            Else
                Return New String(digits.ToArray)
            End If
            pStream.Read()
        Loop
        Throw New Exception("End of file reached.")
    End Function

    ''' <summary>
    ''' Keys are read with ReadJSONString, so they must be quoted. Dictionary.Add throws on a
    ''' duplicate key, so an object that repeats a key fails to parse instead of keeping one of the
    ''' values.
    ''' </summary>
    Private Function ReadJSONObject(ByVal pStream As System.IO.StringReader) As JSONValue
        'assumes object begin with the current char in the stream.
        SkipWhiteSpaceTo(pStream, JSONStreamer.OpenCBracket)
        pStream.Read()

        Dim myDict As Dictionary(Of String, JSONValue) = New Dictionary(Of String, JSONValue)

        GoToNextNonWhiteSpaceChar(pStream)

        If ChrW(pStream.Peek()) = JSONStreamer.CloseCBracket Then
            pStream.Read()
            Return New JSONValue(myDict)
        End If

        Do While True
            Dim aKey As String = ReadJSONString(pStream).GetKnownString()
            SkipWhiteSpaceTo(pStream, JSONStreamer.Colon)
            pStream.Read()
            Dim aValue As JSONValue = ReadJSONValue(pStream)

            myDict.Add(aKey, aValue)

            GoToNextNonWhiteSpaceChar(pStream)
            Select Case ChrW(pStream.Peek())
                Case JSONStreamer.CloseCBracket
                    pStream.Read()
                    Return New JSONValue(myDict)
                Case JSONStreamer.Comma
                    pStream.Read()
                Case Else
                    Throw New Exception("Expected , or }")
            End Select
        Loop
    End Function

    ''' <summary>
    ''' Leaves the stream on the next non-white character without consuming it, and throws if only
    ''' whitespace remains.
    ''' </summary>
    Private Sub GoToNextNonWhiteSpaceChar(ByVal pStream As System.IO.StringReader)
        Do While pStream.Peek >= 0
            If Char.IsWhiteSpace(ChrW(pStream.Peek())) = True Then
                pStream.Read()
            Else
                Exit Sub
            End If
        Loop
        Throw New Exception("End of file reached.")
    End Sub

    ''' <summary>
    ''' Dispatches on the peeked character without consuming it. Each reader consumes its own
    ''' opening character.
    ''' </summary>
    Private Function ReadJSONValue(ByVal pStream As System.IO.StringReader) As JSONValue
        SkipWhiteSpaceTo(pStream, JSONStreamer.PossibleValueStartingChars)
        Dim aChar As Char = ChrW(pStream.Peek())
        Select Case aChar
            Case JSONStreamer.Quote
                Return ReadJSONString(pStream)
            Case JSONStreamer.OpenCBracket
                Return ReadJSONObject(pStream)
            Case JSONStreamer.OpenSqBracket
                Return ReadJSONArray(pStream)
            Case JSONStreamer.cTrue(0)
                Return ReadJSONTrue(pStream)
            Case JSONStreamer.cFalse(0)
                Return ReadJSONFalse(pStream)
            Case JSONStreamer.cNull(0)
                Return ReadJSONNull(pStream)
            Case Else
                ' A leading digit, "-" or "." starts a number. A leading "+" does not, so it falls
                ' through to the exception.
                If Char.IsDigit(aChar) OrElse aChar = "-".ToCharArray()(0) OrElse aChar = JSONStreamer.cPeriod Then
                    Return New JSONValue(ReadJSONNumber(pStream))
                End If
                Throw New Exception("Unexpected character: " & aChar.ToString())

        End Select
    End Function

    ''' <summary>
    ''' The first non-white character must be in pChars and is left unread. Any other character
    ''' throws, as does reaching the end of input.
    ''' </summary>
    Private Sub SkipWhiteSpaceTo(ByVal pStream As System.IO.StringReader, ByVal pChars() As Char)
        Do While pStream.Peek >= 0
            If Char.IsWhiteSpace(ChrW(pStream.Peek())) = True Then
                pStream.Read()
            Else
                Dim aChar As Char
                For Each aChar In pChars
                    If ChrW(pStream.Peek()) = aChar Then
                        Exit Sub
                    End If
                Next
                Throw New Exception("Unexpected character.")
            End If
        Loop
        Throw New Exception("Expected: " & New String(pChars) & " " & "End of file reached.")
    End Sub

    Private Function decodeEscapedUnicodeChar(ByVal pStream As System.IO.StringReader) As Char
        Dim index As Integer = 0
        Dim cEscapeUniChar(3) As Char
        Do While pStream.Peek >= 0 And index <= 3
            cEscapeUniChar(index) = ChrW(pStream.Read())
            index += 1
        Loop
        Dim escapeInt As Integer = Integer.Parse(New String(cEscapeUniChar), Globalization.NumberStyles.HexNumber)
        Return ChrW(escapeInt)
    End Function

    ''' <summary>
    ''' Same contract as the set overload, for a single expected character.
    ''' </summary>
    Private Sub SkipWhiteSpaceTo(ByVal pStream As System.IO.StringReader, ByVal pChar As Char)
        Do While pStream.Peek >= 0
            Dim currChar As Char = ChrW(pStream.Peek())
            If currChar = pChar Then
                Exit Sub
            ElseIf Not Char.IsWhiteSpace(currChar) Then
                Throw New Exception("Expected: " & pChar.ToString)
            Else
                pStream.Read()
            End If
        Loop
        Throw New Exception("Expected: " & pChar.ToString() & " " & "End of file reached.")
    End Sub

    ''' <summary>
    ''' Matches the literal letter by letter and throws on the first mismatch. The following
    ''' character is left unread.
    ''' </summary>
    Private Function ReadJSONFalse(ByVal pStream As System.IO.StringReader) As JSONValue
        Dim aChar As Char
        For Each aChar In JSONStreamer.cFalse
            If aChar <> ChrW(pStream.Read()) Then
                Throw New Exception("Expected: " & New String(JSONStreamer.cFalse))
            End If
        Next
        Return New JSONValue(False)
    End Function

    Private Function ReadJSONTrue(ByVal pStream As System.IO.StringReader) As JSONValue
        Dim aChar As Char
        For Each aChar In JSONStreamer.cTrue
            If aChar <> ChrW(pStream.Read()) Then
                Throw New Exception("Expected: " & New String(JSONStreamer.cTrue))
            End If
        Next
        Return New JSONValue(True)
    End Function

    Private Function ReadJSONNull(ByVal pStream As System.IO.StringReader) As JSONValue
        Dim aChar As Char
        For Each aChar In JSONStreamer.cNull
            If aChar <> ChrW(pStream.Read()) Then
                Throw New Exception("Expected: " & New String(JSONStreamer.cNull))
            End If
        Next
        ' The parameterless JSONValue is what a JSON null becomes.
        Return New JSONValue()
    End Function

    ''' <summary>
    ''' Character-by-character state machine. The first character read must be the opening quote; a
    ''' backslash sets getCharFromEscChar so the next character is decoded as an escape; an
    ''' unescaped quote ends the string. index only marks the first character. Raw control
    ''' characters other than CR, LF and tab are dropped.
    ''' </summary>
    Private Function ReadJSONString(ByVal pStream As System.IO.StringReader) As JSONValue

        Dim index As Integer = 0
        Dim getCharFromEscChar As Boolean = False

        Dim myStrChars As List(Of Char) = New List(Of Char)

        SkipWhiteSpaceTo(pStream, JSONStreamer.Quote)
        Do While pStream.Peek >= 0
            Dim aChar As Char = ChrW(pStream.Read())
            Dim shouldSkipChar As Boolean = False
            ' Tested on the raw character. For escaped letters such as n it is False, and the
            ' escape cases below may set it again.
            If isSkipChar(aChar) Then
                shouldSkipChar = True
            End If

            If index = 0 Then
                If aChar <> JSONStreamer.Quote Then
                    Throw New Exception("String must begin with """"")
                End If
                index += 1
                Continue Do
            End If

            If getCharFromEscChar Then
                Dim aEscChar As Boolean = False
                Select Case aChar
                    Case "u"c
                        aChar = Me.decodeEscapedUnicodeChar(pStream)
                        aEscChar = True
                        If isSkipChar(aChar) Then
                            shouldSkipChar = True
                        End If
                    Case "n"c
                        aChar = JSONStreamer.Linefeed
                    Case "t"c
                        aChar = JSONStreamer.Tab
                    Case "r"c
                        aChar = JSONStreamer.CarriageReturn
                    Case "f"c
                        ' The \f and \b escapes are recognised but dropped from the result.
                        shouldSkipChar = True
                        aChar = JSONStreamer.Formfeed
                    Case "b"c
                        shouldSkipChar = True
                        aChar = JSONStreamer.Backspace
                End Select

                If Not aEscChar AndAlso Not JSONStreamer.isControlChar(aChar) Then
                    Throw New Exception("String contains backslach without a following control character.")
                Else
                    If (Not shouldSkipChar) Then
                        myStrChars.Add(aChar)
                    End If
                    getCharFromEscChar = False
                    aEscChar = False
                End If
            ElseIf aChar = JSONStreamer.Backslash Then
                getCharFromEscChar = True
            ElseIf aChar = JSONStreamer.Quote Then
                Return New JSONValue(New String(myStrChars.ToArray()))
            ElseIf (Not shouldSkipChar) Then
                myStrChars.Add(aChar)
            End If
            index += 1
        Loop
        Throw New Exception("End of file reached.")
    End Function

    ''' <summary>
    ''' True only for control characters other than CR, LF and tab, which are kept.
    ''' </summary>
    Private Function isSkipChar(ByVal c As Char) As Boolean
        If (Not Char.IsControl(c) OrElse c = JSONStreamer.CarriageReturn OrElse c = JSONStreamer.Linefeed OrElse c = JSONStreamer.Tab) Then
            Return False
        End If
        Return True
    End Function

End Class
