Imports System.Globalization

''' <summary>Small conversions that the programs call unqualified.</summary>
Public Module jHelperMethods
    ''' <summary>A text or a number as an Integer; pDefault when it is missing or not a number.</summary>
    Public Function nzInt(value As Object, pDefault As Integer) As Integer
        If value Is Nothing OrElse IsDBNull(value) Then Return pDefault
        Dim d As Double
        If Double.TryParse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, d) _
            AndAlso d >= Integer.MinValue AndAlso d <= Integer.MaxValue Then Return CInt(d)
        Return pDefault
    End Function

    ''' <summary>The date as M/d/yyyy; "" for an unset date.</summary>
    Public Function shortDateString(value As Date) As String
        If value = Date.MinValue Then Return ""
        Return value.ToString("M/d/yyyy", CultureInfo.InvariantCulture)
    End Function
End Module
