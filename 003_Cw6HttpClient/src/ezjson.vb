Imports System.Globalization
Imports System.Text

Namespace Global.ezjson

    ''' <summary>
    ''' One JSON value: a String, a Double, a Boolean, a List(Of JSONValue) (array), a
    ''' Dictionary(Of String, JSONValue) (object) or Nothing (null). Dates are held as text.
    ''' </summary>
    Public Class JSONValue
        Private ReadOnly mValue As Object

        Public Sub New(value As String)
            mValue = value
        End Sub
        Public Sub New(value As Double)
            mValue = value
        End Sub
        Public Sub New(value As Boolean)
            mValue = value
        End Sub
        Public Sub New(value As Date)
            ' A value at midnight keeps only its year-month-day text, and any other time adds T
            ' with hours, minutes and seconds, so fractions of a second and the date's Kind are
            ' lost; the result is a String, so it encodes and reads back as text, not as a Date.
            mValue = If(value.TimeOfDay = TimeSpan.Zero, value.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture),
                        value.ToString("yyyy-MM-dd'T'HH:mm:ss", CultureInfo.InvariantCulture))
        End Sub
        Public Sub New(value As List(Of JSONValue))
            mValue = value
        End Sub
        Public Sub New(value As Dictionary(Of String, JSONValue))
            mValue = value
        End Sub

        ''' <summary>Text as it stands; a number or flag as invariant text; null gives Nothing.</summary>
        Public Function GetKnownString() As String
            ' A JSON null comes back as Nothing here, so a caller that expects text must check for
            ' it.
            If mValue Is Nothing OrElse TypeOf mValue Is String Then Return mValue
            ' The round-trip "R" format writes text that parses back to the same Double, e.g. 2.5
            ' gives "2.5".
            If TypeOf mValue Is Double Then Return CDbl(mValue).ToString("R", CultureInfo.InvariantCulture)
            If TypeOf mValue Is Boolean Then Return If(CBool(mValue), "true", "false")
            Throw New InvalidCastException("JSON value is not a string")
        End Function

        ''' <summary>A number, or text that parses as one; null gives 0.</summary>
        Public Function GetKnownDouble() As Double
            If mValue Is Nothing Then Return 0
            ' Text is parsed with invariant rules, so "1.5" gives 1.5 whatever the machine's
            ' culture; text that is not a number throws FormatException.
            If TypeOf mValue Is String Then Return Double.Parse(mValue, CultureInfo.InvariantCulture)
            ' Convert turns a Boolean into 1 or 0, while a list or dictionary throws
            ' InvalidCastException.
            Return Convert.ToDouble(mValue, CultureInfo.InvariantCulture)
        End Function

        Public Function GetKnownBoolean() As Boolean
            If mValue Is Nothing Then Return False
            ' Boolean.Parse takes "true" or "false" in any letter case, with surrounding spaces;
            ' other text throws FormatException.
            If TypeOf mValue Is String Then Return Boolean.Parse(mValue)
            ' A Double gives True for any value other than 0, while a list or dictionary throws
            ' InvalidCastException.
            Return Convert.ToBoolean(mValue)
        End Function

        Public Function GetKnownArrayAsList() As List(Of JSONValue)
            ' DirectCast throws InvalidCastException when the value is not an array, and a JSON
            ' null gives Nothing, not an empty list.
            Return DirectCast(mValue, List(Of JSONValue))
        End Function

        Public Function GetKnownObjectAsDictionary() As Dictionary(Of String, JSONValue)
            Return DirectCast(mValue, Dictionary(Of String, JSONValue))
        End Function

        Public Function getValueAsObject() As Object
            Return mValue
        End Function
    End Class

    ''' <summary>The answer of a lookup: Found, and the value found.</summary>
    Public Class JSONRval
        Public Found As Boolean
        Public Rval As JSONValue

        Public Sub New(found As Boolean, rval As JSONValue)
            Me.Found = found
            Me.Rval = rval
        End Sub
    End Class

    Public Class JSON
        ''' <summary>
        ''' Follows a slash path ("params/requestedDocumentID") through nested objects.
        ''' </summary>
        Public Shared Function GetValueOf(path As String, doc As Dictionary(Of String, JSONValue)) As JSONRval
            ' Each step moves current one object deeper; when a step lands on a value that is not
            ' an object, current becomes Nothing and the next lookup returns not found.
            Dim current As Dictionary(Of String, JSONValue) = doc
            ' Split yields at least one part, so an empty path looks up the key "" and a key that
            ' itself holds a slash can't be reached; "params/requestedDocumentID" looks up params
            ' in doc, then requestedDocumentID inside that object.
            Dim parts As String() = path.Split("/"c)
            For i As Integer = 0 To parts.Length - 1
                Dim v As JSONValue = Nothing
                If current Is Nothing OrElse Not current.TryGetValue(parts(i), v) Then Return New JSONRval(False, Nothing)
                ' A key holding JSON null still counts as found, with Rval wrapping Nothing, so
                ' Found and a null value must be checked apart.
                If i = parts.Length - 1 Then Return New JSONRval(True, v)
                current = TryCast(v.getValueAsObject(), Dictionary(Of String, JSONValue))
            Next
            Return New JSONRval(False, Nothing)
        End Function

        Public Shared Function EncodeToStr(doc As Dictionary(Of String, JSONValue)) As String
            Dim sb As New StringBuilder
            ' Wrapping the document lets the one recursive Encode treat the top level like any
            ' nested object.
            Encode(New JSONValue(doc), sb)
            Return sb.ToString()
        End Function

        Private Shared Sub Encode(v As JSONValue, sb As StringBuilder)
            ' A Nothing entry in a list or dictionary and a value wrapping Nothing both come out
            ' as null.
            Dim o As Object = If(v Is Nothing, Nothing, v.getValueAsObject())
            If o Is Nothing Then
                sb.Append("null")
            ElseIf TypeOf o Is String Then
                EncodeString(o, sb)
            ElseIf TypeOf o Is Double Then
                ' The same round-trip text as GetKnownString, so the number reads back to the same
                ' Double.
                sb.Append(CDbl(o).ToString("R", CultureInfo.InvariantCulture))
            ElseIf TypeOf o Is Boolean Then
                sb.Append(If(CBool(o), "true", "false"))
            ElseIf TypeOf o Is List(Of JSONValue) Then
                sb.Append("[")
                Dim first As Boolean = True
                For Each item As JSONValue In DirectCast(o, List(Of JSONValue))
                    If Not first Then sb.Append(",")
                    first = False
                    Encode(item, sb)
                Next
                sb.Append("]")
            Else
                ' Only the constructors set the value, so anything not matched above is the
                ' dictionary; keys come out in its enumeration order, with no spaces or line
                ' breaks added.
                sb.Append("{")
                Dim first As Boolean = True
                For Each kv As KeyValuePair(Of String, JSONValue) In DirectCast(o, Dictionary(Of String, JSONValue))
                    If Not first Then sb.Append(",")
                    first = False
                    EncodeString(kv.Key, sb)
                    sb.Append(":")
                    Encode(kv.Value, sb)
                Next
                sb.Append("}")
            End If
        End Sub

        Private Shared Sub EncodeString(s As String, sb As StringBuilder)
            sb.Append(""""c)
            For Each c As Char In s
                Select Case c
                    Case """"c : sb.Append("\""")
                    Case "\"c : sb.Append("\\")
                    Case vbLf : sb.Append("\n")
                    Case vbCr : sb.Append("\r")
                    Case vbTab : sb.Append("\t")
                    Case vbBack : sb.Append("\b")
                    Case vbFormFeed : sb.Append("\f")
                    Case Else
                        If AscW(c) < 32 Then sb.Append("\u" & AscW(c).ToString("x4")) Else sb.Append(c)
                End Select
            Next
            sb.Append(""""c)
        End Sub
    End Class

    ''' <summary>Reads JSON text whose top level is an object.</summary>
    Public Class JSONStreamer
        ''' <summary>
        ''' The text and the read position are state shared by all the reading methods, so calls on
        ''' one instance must not overlap.
        ''' </summary>
        Private mText As String
        Private mPos As Integer

        Public Function ReadJSONData(text As String) As Dictionary(Of String, JSONValue)
            mText = text
            ' Resetting both lets one instance read several documents one after another.
            mPos = 0
            Dim v As JSONValue = ReadValue()
            SkipSpace()
            ' Only whitespace may follow the value, so two objects in a row are refused.
            If mPos <> mText.Length Then Throw Fail("unexpected text after the document")
            Dim d As Dictionary(Of String, JSONValue) = TryCast(v.getValueAsObject(), Dictionary(Of String, JSONValue))
            ' A top level that is an array, a scalar or null is refused, so the caller always gets
            ' a dictionary.
            If d Is Nothing Then Throw Fail("the document is not a JSON object")
            Return d
        End Function

        ''' <summary>
        ''' Returns rather than throws so callers write Throw Fail(...); the message carries mPos as
        ''' it stands when built, e.g. "JSON: expected : at position 7".
        ''' </summary>
        Private Function Fail(message As String) As FormatException
            Return New FormatException("JSON: " & message & " at position " & mPos)
        End Function

        Private Sub SkipSpace()
            While mPos < mText.Length AndAlso Char.IsWhiteSpace(mText(mPos))
                mPos += 1
            End While
        End Sub

        Private Sub Expect(word As String)
            ' CompareOrdinal checks the exact characters at mPos, so a word cut short by the end
            ' of the text fails, and the position moves only past a full match.
            If String.CompareOrdinal(mText, mPos, word, 0, word.Length) <> 0 Then Throw Fail("expected " & word)
            mPos += word.Length
        End Sub

        Private Function ReadValue() As JSONValue
            SkipSpace()
            If mPos >= mText.Length Then Throw Fail("unexpected end")
            Select Case mText(mPos)
                Case "{"c
                    mPos += 1
                    Dim d As New Dictionary(Of String, JSONValue)
                    SkipSpace()
                    If mText(mPos) = "}"c Then mPos += 1 : Return New JSONValue(d)
                    Do
                        SkipSpace()
                        Dim key As String = ReadString()
                        SkipSpace()
                        Expect(":")
                        ' A key seen twice keeps its last value.
                        d(key) = ReadValue()
                        SkipSpace()
                        ' A comma continues, otherwise a closing brace must follow; a comma just
                        ' before the brace fails in ReadString, since the next key must start with
                        ' a quote.
                        If mPos < mText.Length AndAlso mText(mPos) = ","c Then mPos += 1 Else Expect("}") : Return New JSONValue(d)
                    Loop
                Case "["c
                    mPos += 1
                    Dim l As New List(Of JSONValue)
                    SkipSpace()
                    If mText(mPos) = "]"c Then mPos += 1 : Return New JSONValue(l)
                    Do
                        l.Add(ReadValue())
                        SkipSpace()
                        ' A comma before the closing bracket sends "]" to the number branch, where
                        ' the empty text fails as "bad value".
                        If mPos < mText.Length AndAlso mText(mPos) = ","c Then mPos += 1 Else Expect("]") : Return New JSONValue(l)
                    Loop
                Case """"c
                    Return New JSONValue(ReadString())
                Case "t"c
                    Expect("true") : Return New JSONValue(True)
                Case "f"c
                    Expect("false") : Return New JSONValue(False)
                Case "n"c
                    ' CStr(Nothing) selects the String constructor with Nothing, which stores a
                    ' null, not empty text.
                    Expect("null") : Return New JSONValue(CStr(Nothing))
                Case Else
                    Dim start As Integer = mPos
                    ' The scan takes the run of number characters, e.g. "-12.5e2," stops at the
                    ' comma and parses -12.5e2 as -1250; the Float style also lets forms such as
                    ' +1 or .5 through.
                    While mPos < mText.Length AndAlso "+-0123456789.eE".IndexOf(mText(mPos)) >= 0
                        mPos += 1
                    End While
                    Dim n As Double
                    If Not Double.TryParse(mText.Substring(start, mPos - start), NumberStyles.Float, CultureInfo.InvariantCulture, n) Then
                        ' Moving back to where the value began makes the error point at its start.
                        mPos = start
                        Throw Fail("bad value")
                    End If
                    Return New JSONValue(n)
            End Select
        End Function

        Private Function ReadString() As String
            Expect("""")
            Dim sb As New StringBuilder
            Do
                If mPos >= mText.Length Then Throw Fail("unterminated string")
                Dim c As Char = mText(mPos)
                mPos += 1
                ' An unescaped quote ends the string; raw control characters inside it are kept as
                ' they are.
                If c = """"c Then Return sb.ToString()
                If c <> "\"c Then
                    sb.Append(c)
                    Continue Do
                End If
                If mPos >= mText.Length Then Throw Fail("unterminated string")
                c = mText(mPos)
                mPos += 1
                Select Case c
                    Case "n"c : sb.Append(vbLf)
                    Case "r"c : sb.Append(vbCr)
                    Case "t"c : sb.Append(vbTab)
                    Case "b"c : sb.Append(vbBack)
                    Case "f"c : sb.Append(vbFormFeed)
                    Case "u"c
                        If mPos + 4 > mText.Length Then Throw Fail("bad \u escape")
                        ' Exactly four characters are read as hex; text that is not hex makes
                        ' Integer.Parse throw its own FormatException without the position, and a
                        ' surrogate pair written as two escapes comes out as its two halves in
                        ' order.
                        sb.Append(ChrW(Integer.Parse(mText.Substring(mPos, 4), NumberStyles.HexNumber)))
                        mPos += 4
                    Case """"c, "\"c, "/"c : sb.Append(c)
                    Case Else : Throw Fail("bad escape \" & c)
                End Select
            Loop
        End Function
    End Class
End Namespace
