' Stand-in for the host's JSON tokenizer (EViewsEdx.JsonReader), written from what 001's FredParser and
' 004's EiaParser call. It reads UTF-8 JSON from a byte array or streams it from a file, one token a call,
' and accepts several top-level values in a row (a bulk file is one object a line).
Namespace EViewsEdx

    Public Enum JsonTokenType
        JSON_ERROR = -1
        JSON_EOF = 0
        JSON_OBJECT_BEGIN
        JSON_OBJECT_END
        JSON_ARRAY_BEGIN
        JSON_ARRAY_END
        JSON_FIELDNAME
        JSON_STRING
        JSON_NUMBER
        JSON_BOOL
        JSON_NULL
    End Enum

    Public Class JsonReader

        Private Const BufferSize As Integer = 65536

        Private input As Stream
        Private buffer(BufferSize - 1) As Byte
        Private bufferStart As Long  ' stream offset of buffer(0)
        Private bufferLength As Integer
        Private bufferIndex As Integer

        ' open containers: True for an object, with the offset of each opening bracket
        Private containers As New List(Of Boolean)
        Private containerStarts As New List(Of Long)
        Private lastClosedStart As Long = -1
        Private failed As Boolean

        Private hasPeek As Boolean
        Private peekType As JsonTokenType
        Private peekValue As Object
        Private peekStart As Long

        Public Sub AttachToData(data As Byte(), options As String)
            Attach(New MemoryStream(If(data, New Byte() {}), False))
        End Sub

        Public Sub AttachToFile(filePath As String, options As String)
            Attach(New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read))
        End Sub

        Public Sub Detach()
            If input IsNot Nothing Then input.Dispose()
            input = Nothing
            Restart(0)
        End Sub

        Private Sub Attach(stream As Stream)
            Detach()
            input = stream
            bufferStart = 0
            bufferLength = 0
            Restart(0)
            If PeekByte() = &HEF Then Restart(3) ' UTF-8 byte order mark
        End Sub

        ''' <summary>Offset of the next token (of the peeked one, after a Peek).</summary>
        Public Function GetPosition() As Long
            If hasPeek Then Return peekStart
            SkipWhitespace()
            Return bufferStart + bufferIndex
        End Function

        ''' <summary>Goes to a top-level value that starts at this offset.</summary>
        Public Sub Restart(position As Long)
            containers.Clear()
            containerStarts.Clear()
            hasPeek = False
            failed = False
            lastClosedStart = -1
            If position >= bufferStart AndAlso position <= bufferStart + bufferLength Then
                bufferIndex = CInt(position - bufferStart)
            Else
                bufferStart = position
                bufferLength = 0
                bufferIndex = 0
            End If
        End Sub

        Public Function PeekToken(ByRef val As Object) As JsonTokenType
            If Not hasPeek Then
                peekStart = GetPosition()
                peekType = Lex(peekValue)
                hasPeek = True
            End If
            val = peekValue
            Return peekType
        End Function

        Public Function ReadToken(ByRef val As Object) As JsonTokenType
            Dim t As JsonTokenType = PeekToken(val)
            hasPeek = False
            Select Case t
                Case JsonTokenType.JSON_OBJECT_BEGIN, JsonTokenType.JSON_ARRAY_BEGIN
                    containers.Add(t = JsonTokenType.JSON_OBJECT_BEGIN)
                    containerStarts.Add(peekStart)
                Case JsonTokenType.JSON_OBJECT_END, JsonTokenType.JSON_ARRAY_END
                    Dim last As Integer = containers.Count - 1
                    If last < 0 OrElse containers(last) <> (t = JsonTokenType.JSON_OBJECT_END) Then Return Fail()
                    lastClosedStart = containerStarts(last)
                    containers.RemoveAt(last)
                    containerStarts.RemoveAt(last)
                Case JsonTokenType.JSON_EOF
                    If containers.Count > 0 Then Return Fail()
            End Select
            Return t
        End Function

        ''' <summary>Reads the next whole value, scalar or nested.</summary>
        Public Sub SkipValue()
            Dim val As Object = Nothing
            Dim depth As Integer = containers.Count
            Dim t As JsonTokenType = ReadToken(val)
            Do While containers.Count > depth AndAlso t <> JsonTokenType.JSON_EOF AndAlso t <> JsonTokenType.JSON_ERROR
                t = ReadToken(val)
            Loop
        End Sub

        ''' <summary>Goes back to the start of the object or array that was just closed.</summary>
        Public Sub RewindValue()
            If lastClosedStart < 0 Then Exit Sub
            Dim target As Long = lastClosedStart
            Dim openContainers As New List(Of Boolean)(containers)
            Dim openStarts As New List(Of Long)(containerStarts)
            Restart(target)
            containers.AddRange(openContainers)
            containerStarts.AddRange(openStarts)
        End Sub

        ''' <summary>Reads on to a field of the top-level object; the next ReadToken gives its value.</summary>
        Public Function SkipToField(name As String) As Boolean
            Dim val As Object = Nothing
            Do
                Dim t As JsonTokenType = ReadToken(val)
                If t = JsonTokenType.JSON_EOF Or t = JsonTokenType.JSON_ERROR Then Return False
                If t = JsonTokenType.JSON_FIELDNAME AndAlso containers.Count = 1 AndAlso CStr(val) = name Then Return True
            Loop
        End Function

        Private Function Fail() As JsonTokenType
            failed = True
            hasPeek = False
            Return JsonTokenType.JSON_ERROR
        End Function

        Private Function Lex(ByRef val As Object) As JsonTokenType
            val = Nothing
            If failed Then Return JsonTokenType.JSON_ERROR
            Dim c As Integer = ReadByteSkipping()
            Select Case c
                Case -1 : Return JsonTokenType.JSON_EOF
                Case AscW("{"c) : Return JsonTokenType.JSON_OBJECT_BEGIN
                Case AscW("}"c) : Return JsonTokenType.JSON_OBJECT_END
                Case AscW("["c) : Return JsonTokenType.JSON_ARRAY_BEGIN
                Case AscW("]"c) : Return JsonTokenType.JSON_ARRAY_END
                Case AscW(""""c)
                    Dim text As String = LexString()
                    If text Is Nothing Then Return Fail()
                    val = text
                    If containers.Count > 0 AndAlso containers(containers.Count - 1) AndAlso PeekByteSkipping() = AscW(":"c) Then
                        Return JsonTokenType.JSON_FIELDNAME
                    End If
                    Return JsonTokenType.JSON_STRING
            End Select
            Dim word As New Text.StringBuilder(ChrW(c))
            Do While PeekByte() >= 0 AndAlso ("{}[]"":, " & vbTab & vbCr & vbLf).IndexOf(ChrW(PeekByte())) < 0
                word.Append(ChrW(ReadByte()))
            Loop
            Select Case word.ToString()
                Case "true" : val = True : Return JsonTokenType.JSON_BOOL
                Case "false" : val = False : Return JsonTokenType.JSON_BOOL
                Case "null" : Return JsonTokenType.JSON_NULL
            End Select
            Dim number As Double
            If c <> AscW("+"c) AndAlso Double.TryParse(word.ToString(), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number) Then
                val = number
                Return JsonTokenType.JSON_NUMBER
            End If
            Return Fail()
        End Function

        ' the text of a string whose opening quote was read; Nothing when it is malformed
        Private Function LexString() As String
            Dim bytes As New MemoryStream()
            Do
                Dim c As Integer = ReadByte()
                If c < 0 Then Return Nothing
                If c = AscW(""""c) Then Exit Do
                If c <> AscW("\"c) Then
                    bytes.WriteByte(CByte(c))
                    Continue Do
                End If
                Dim escaped As String
                c = ReadByte()
                Select Case c
                    Case AscW("b"c) : escaped = vbBack
                    Case AscW("f"c) : escaped = vbFormFeed
                    Case AscW("n"c) : escaped = vbLf
                    Case AscW("r"c) : escaped = vbCr
                    Case AscW("t"c) : escaped = vbTab
                    Case AscW("u"c)
                        Dim code As Integer = ReadHex4()
                        If code < 0 Then Return Nothing
                        escaped = ChrW(code)
                        If code >= &HD800 AndAlso code < &HDC00 AndAlso ReadByte() = AscW("\"c) AndAlso ReadByte() = AscW("u"c) Then
                            code = ReadHex4()
                            If code < 0 Then Return Nothing
                            escaped &= ChrW(code)
                        End If
                    Case AscW(""""c), AscW("\"c), AscW("/"c) : escaped = ChrW(c)
                    Case Else : Return Nothing
                End Select
                Dim encoded As Byte() = Text.Encoding.UTF8.GetBytes(escaped)
                bytes.Write(encoded, 0, encoded.Length)
            Loop
            Return Text.Encoding.UTF8.GetString(bytes.ToArray())
        End Function

        Private Function ReadHex4() As Integer
            Dim code As Integer = 0
            For i As Integer = 1 To 4
                Dim digit As Integer = "0123456789abcdef".IndexOf(Char.ToLowerInvariant(ChrW(Math.Max(ReadByte(), 0))))
                If digit < 0 Then Return -1
                code = code * 16 + digit
            Next
            Return code
        End Function

        ' whitespace, commas and colons only separate tokens
        Private Sub SkipWhitespace()
            Dim c As Integer = PeekByte()
            Do While c = 32 Or c = 9 Or c = 10 Or c = 13 Or c = AscW(","c) Or c = AscW(":"c)
                ReadByte()
                c = PeekByte()
            Loop
        End Sub

        Private Function ReadByteSkipping() As Integer
            SkipWhitespace()
            Return ReadByte()
        End Function

        Private Function PeekByteSkipping() As Integer
            Dim c As Integer = PeekByte()
            Do While c = 32 Or c = 9 Or c = 10 Or c = 13
                ReadByte()
                c = PeekByte()
            Loop
            Return c
        End Function

        Private Function PeekByte() As Integer
            If bufferIndex >= bufferLength Then
                If input Is Nothing Then Return -1
                bufferStart += bufferIndex
                input.Position = bufferStart
                bufferLength = input.Read(buffer, 0, BufferSize)
                bufferIndex = 0
                If bufferLength <= 0 Then bufferLength = 0 : Return -1
            End If
            Return buffer(bufferIndex)
        End Function

        Private Function ReadByte() As Integer
            Dim c As Integer = PeekByte()
            If c >= 0 Then bufferIndex += 1
            Return c
        End Function

    End Class

End Namespace
