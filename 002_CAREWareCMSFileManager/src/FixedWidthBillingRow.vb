Imports System.Globalization

Namespace FixedWidthBilling.FixedWidthBilling
    ''' <summary>
    ''' One fixed-width record: text left-aligned and padded, dates as 8 columns CCYYMMDD (blank for
    ''' an unset date), numbers right-aligned and zero-padded. Offsets are zero-based.
    ''' </summary>
    Public Class FixedWidthBillingRow
        ''' <summary>
        ''' Subclasses share this array and may replace it. The offsets used by the getters and
        ''' setters must fit inside its length.
        ''' </summary>
        Protected mContent As Char()
        Private ReadOnly mPad As Char

        Public Sub New(ByVal length As Integer, ByVal padChar As Char)
            mPad = padChar
            ' Starts fully padded, so unset fields read back as empty text, a MinValue date or
            ' zero.
            mContent = New String(padChar, length).ToCharArray()
        End Sub

        Public Property content() As Char()
            Get
                Return mContent
            End Get
            Set(value As Char())
                mContent = value
            End Set
        End Property

        ''' <summary>The columns' text without its trailing padding.</summary>
        Protected Function getText(ByVal start As Integer, ByVal length As Integer) As String
            ' Only trailing pad characters are removed: "AB  " reads as "AB", while leading spaces
            ' stay.
            Return New String(mContent, start, length).TrimEnd(mPad)
        End Function

        ''' <summary>Writes the value left-aligned, cut or padded to the width.</summary>
        Protected Sub setText(ByVal value As String, ByVal start As Integer, ByVal length As Integer)
            If value Is Nothing Then value = ""
            ' PadRight never shortens, so CopyTo taking exactly length characters both pads and
            ' truncates: "ABCDEF" at width 4 writes "ABCD".
            value.PadRight(length, mPad).CopyTo(0, mContent, start, length)
        End Sub

        Protected Function getDate(ByVal start As Integer) As Date
            Dim result As Date
            If Date.TryParseExact(New String(mContent, start, 8), "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, result) Then Return result
            ' Nothing here is Date.MinValue, which setDate writes back as blank, so a blank date
            ' round-trips.
            Return Nothing
        End Function

        Protected Sub setDate(ByVal value As Date, ByVal start As Integer)
            setText(If(value = Date.MinValue, "", value.ToString("yyyyMMdd", CultureInfo.InvariantCulture)), start, 8)
        End Sub

        Protected Function getNumber(ByVal start As Integer, ByVal length As Integer) As Long
            Dim result As Long
            ' A failed parse leaves result at 0, so blank or non-numeric columns read as 0.
            Long.TryParse(New String(mContent, start, length).Trim(), result)
            Return result
        End Function

        Protected Sub setNumber(ByVal value As Long, ByVal start As Integer, ByVal length As Integer)
            ' Zero-padded on the left: 42 at width 5 becomes "00042".
            setText(value.ToString(CultureInfo.InvariantCulture).PadLeft(length, "0"c), start, length)
        End Sub
    End Class
End Namespace
