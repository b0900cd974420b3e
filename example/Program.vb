' The library in use: reads a JSON file, looks a value up by a slash path and a kind, and writes
' the file back.
Module Program
    Function Main(args As String()) As Integer
        Dim data As Dictionary(Of String, JSONValue)
        Try
            data = JSON.DecodeFromStr(IO.File.ReadAllText(args(0)))
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        If args.Length >= 3 Then
            Dim kind = CType([Enum].Parse(GetType(JSONValue.JSONValueType), args(2)), JSONValue.JSONValueType)
            Dim result = JSON.GetValueOf(args(1), data, kind)
            If result.Found Then
                Dim out As New IO.StreamWriter(Console.OpenStandardOutput())
                out.Write(args(1) & " = ")
                result.Rval.WriteJSON(out, New Indenter)
                out.WriteLine()
                out.Flush()
            Else
                Console.WriteLine("No " & kind.ToString() & " found at " & args(1))
            End If
        End If
        Console.WriteLine(JSON.EncodeToStr(data))
        Return 0
    End Function
End Module
