' Represents one JSON value as a type tag plus a private payload object and writes it out as JSON
' text. Each constructor picks the payload class and sets ValueType to match, and every accessor
' and writer relies on that pairing when it casts the payload. WriteJSON dispatches on ValueType
' to the payload's own writer. Arrays and objects hold JSONValue children and recurse through them
' with a shared Indenter, so nested output is written depth-first.
Imports System.IO
<Serializable>
Public Class JSONValue

    Public Enum JSONValueType
        [String]
        Number
        Array
        [Object]
        [true]
        [false]
        [null]
    End Enum

    ''' <summary>
    ''' Set only in a constructor, together with mNativeJSONClass, so the tag always names the
    ''' payload's class.
    ''' </summary>
    Public ReadOnly ValueType As JSONValueType

    Private ReadOnly mNativeJSONClass As Object

    <Serializable>
    Private Class JSONTrue
        ''' <summary>
        ''' Read only by getValueAsObject. The writer emits the literal and does not use this field.
        ''' </summary>
        Public ReadOnly Value As Boolean = True

        Public Sub WriteJSON(pStreamWriter As System.IO.StreamWriter)
            pStreamWriter.Write("true")
        End Sub
    End Class

    <Serializable>
    Private Class JSONString

        Public Value As String

        Public Sub New(pValue As String)
            ' A Nothing string becomes an empty JSON string ("") rather than a null value.
            If pValue Is Nothing Then
                Value = ""
            Else
                Value = pValue
            End If
        End Sub

        Public Sub New(pValue As Char())
            Value = New String(pValue)
        End Sub

        Public Sub WriteJSON(pStream As System.IO.StreamWriter)
            pStream.Write(JSONStreamer.EncodeString(Value))
        End Sub
    End Class


    <Serializable>
    Private Class JSONNumber
        Public ReadOnly Value As Double

        Public Sub New(pValue As Double)
            Value = pValue
        End Sub

        ''' <summary>
        ''' Throws a plain Exception if the value is NaN or infinite, which JSON cannot hold.
        ''' Otherwise writes the invariant-culture ToString text.
        ''' </summary>
        Public Sub WriteJSON(pStream As System.IO.StreamWriter)
            If Not Double.IsFinite(Value) Then
                Throw New Exception("Unable to parse numeric value.")
            End If
            pStream.Write(Value.ToString(Globalization.CultureInfo.InvariantCulture))
        End Sub

    End Class


    <Serializable>
    Private Class JSONNull
        Public Sub WriteJSON(pStreamWriter As System.IO.StreamWriter)
            pStreamWriter.Write("null")
        End Sub
    End Class

    <Serializable>
    Private Class JSONFalse
        Public Value As Boolean = False


        Public Sub WriteJSON(pStreamWriter As System.IO.StreamWriter)
            pStreamWriter.Write("false")
        End Sub
    End Class

    <Serializable>
    Private Class JSONArray
        Public ReadOnly Value As List(Of JSONValue)

        Public Sub New(pValue As List(Of JSONValue))
            ' An array must have a list, even an empty one. The list is stored as given, not
            ' copied.
            If pValue Is Nothing Then
                Throw New Exception("pValue cannot be nothing.")
            End If
            Value = pValue
        End Sub


        Public Sub WriteJSON(pStreamWriter As System.IO.StreamWriter, ind As Indenter)
            ' The indenter is shared with the whole tree. Each Inc here is matched by the Dec
            ' below, so sibling values after this array go back to the outer level. A comma is
            ' written before every element except the first, so a three-item list gets two commas.
            pStreamWriter.Write("[")
            pStreamWriter.Write(ind.Inc().CrAndTabs())
            Dim isFirst As Boolean = True
            For Each nextValue As JSONValue In Value
                If Not isFirst Then
                    pStreamWriter.Write(",")
                    pStreamWriter.Write(ind.CrAndTabs())
                Else
                    isFirst = False
                End If
                nextValue.WriteJSON(pStreamWriter, ind)
            Next
            ' For an empty list, nothing is written between the two line breaks.
            pStreamWriter.Write(ind.Dec().CrAndTabs())
            pStreamWriter.Write("]")
        End Sub
    End Class

    Public Function IsNull() As Boolean
        ' This checks the exact payload class. For the null payload it gives the same answer as
        ' testing ValueType.
        Return mNativeJSONClass.GetType Is GetType(JSONNull)
    End Function

    Public Function GetKnownString() As String
        ' A JSON null reads as "". Any payload other than a string or null fails the cast with an
        ' InvalidCastException.
        If TypeOf mNativeJSONClass Is JSONNull Then Return ""
        Return CType(mNativeJSONClass, JSONString).Value
    End Function

    Public Function GetKnownDouble() As Double
        Return CType(mNativeJSONClass, JSONNumber).Value
    End Function

    Public Function GetKnownArrayAsList() As List(Of JSONValue)
        ' Returns the same list held by the payload, so changes to it show up in this value and in
        ' later output.
        Return CType(mNativeJSONClass, JSONArray).Value
    End Function

    Public Function getValueAsObject() As Object

        Select Case ValueType
            Case JSONValueType.Array
                Return CType(mNativeJSONClass, JSONArray).Value
            Case JSONValueType.false
                Return CType(mNativeJSONClass, JSONFalse).Value
            Case JSONValueType.null
                ' Null maps to DBNull.Value, not Nothing. The booleans return their payload's
                ' fixed Value field.
                Return DBNull.Value
            Case JSONValueType.Number
                Return CType(mNativeJSONClass, JSONNumber).Value
            Case JSONValueType.Object
                Return CType(mNativeJSONClass, JSONObject).Value
            Case JSONValueType.String
                Return CType(mNativeJSONClass, JSONString).Value
            Case JSONValueType.true
                Return CType(mNativeJSONClass, JSONTrue).Value
            Case Else
                Throw New Exception("Unknown value type: " & ValueType.ToString)
        End Select
    End Function

    Public Function GetKnownBoolean() As Boolean
        ' Unlike the other GetKnown accessors, this raises its own exception instead of failing a
        ' cast.
        If mNativeJSONClass.GetType Is GetType(JSONTrue) Then Return True
        If mNativeJSONClass.GetType Is GetType(JSONFalse) Then Return False
        Throw New Exception("Not a boolean.")
    End Function

    Public Function GetKnownObjectAsDictionary() As Dictionary(Of String, JSONValue)
        Try
            Return CType(mNativeJSONClass, JSONObject).Value
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' The parameterless constructor yields a JSON null.
    ''' </summary>
    Public Sub New()
        mNativeJSONClass = New JSONNull
        ValueType = JSONValueType.null
    End Sub

    Public Sub New(pKnownString As String)
        mNativeJSONClass = New JSONString(pKnownString)
        ValueType = JSONValueType.String

    End Sub

    Public Sub New(pDate As Date)
        Dim nativeString As String
        nativeString = pDate.ToString
        ' A default Date (Nothing) becomes "". Any other date is stored as the culture-dependent
        ' ToString text, not as a number.
        If pDate = Nothing Then nativeString = ""
        mNativeJSONClass = New JSONString(nativeString)
        ValueType = JSONValueType.String

    End Sub

    Public Sub New(pKnownDouble As Double)
        ' NaN and infinities are accepted here and only rejected when the number is written.
        mNativeJSONClass = New JSONNumber(pKnownDouble)
        ValueType = JSONValueType.Number

    End Sub

    Public Sub New(pValue As List(Of JSONValue))
        mNativeJSONClass = New JSONArray(pValue)
        ValueType = JSONValueType.Array

    End Sub

    Public Sub New(pValue As Dictionary(Of String, JSONValue))
        mNativeJSONClass = New JSONObject(pValue)
        ValueType = JSONValueType.Object

    End Sub

    Public Sub New(pValue As Boolean)
        ' True and false use separate payload classes and tags, so no boolean payload carries a
        ' variable value.
        If pValue Then
            mNativeJSONClass = New JSONTrue
            ValueType = JSONValueType.true
        Else
            mNativeJSONClass = New JSONFalse
            ValueType = JSONValueType.false
        End If
    End Sub

    ''' <summary>
    ''' Only arrays and objects receive the indenter, because scalar values write a single token and
    ''' never change indentation.
    ''' </summary>
    Public Sub WriteJSON(pStream As System.IO.StreamWriter, ind As Indenter)
        Select Case ValueType
            Case JSONValueType.Array
                CType(mNativeJSONClass, JSONArray).WriteJSON(pStream, ind)
            Case JSONValueType.false
                CType(mNativeJSONClass, JSONFalse).WriteJSON(pStream)
            Case JSONValueType.null
                CType(mNativeJSONClass, JSONNull).WriteJSON(pStream)
            Case JSONValueType.Number
                CType(mNativeJSONClass, JSONNumber).WriteJSON(pStream)
            Case JSONValueType.Object
                DirectCast(mNativeJSONClass, JSONObject).WriteJSON(pStream, ind)
            Case JSONValueType.String
                CType(mNativeJSONClass, JSONString).WriteJSON(pStream)
            Case JSONValueType.true
                CType(mNativeJSONClass, JSONTrue).WriteJSON(pStream)
            Case Else
                Throw New Exception("Unknown value type: " & ValueType.ToString)
        End Select

    End Sub


End Class
