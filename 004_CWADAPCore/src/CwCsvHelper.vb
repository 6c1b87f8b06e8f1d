Imports System.Text

Namespace Global.CwCsvHelper
    ''' <summary>Builds CSV text field by field; a field with a comma, quote or line break is quoted.</summary>
    Public Class CwCsvWriter
        Private ReadOnly mText As New StringBuilder
        Private mRowStarted As Boolean = False

        Public Sub WriteField(pValue As String)
            If mRowStarted Then mText.Append(",")
            mRowStarted = True
            If pValue.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then pValue = """" & pValue.Replace("""", """""") & """"
            mText.Append(pValue)
        End Sub

        Public Sub NextRow()
            mText.Append(vbCrLf)
            mRowStarted = False
        End Sub

        Public Overrides Function ToString() As String
            Return mText.ToString()
        End Function
    End Class
End Namespace
